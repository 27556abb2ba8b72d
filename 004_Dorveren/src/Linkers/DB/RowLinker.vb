' Matches the data rows of two Excel ranges, a source and a target, by the text of their primary
' key columns. Each row is classified as linked, missing on the other side, a duplicate key or a
' duplicate record, and the result is written into a MapList and the pair's result list. Link
' first optionally sorts both sheets and builds a KeyData per side. It retypes keys that are
' duplicated on the other side, joins equal keys, and can regroup the sheets by row type and start
' over. It then gives unmatched rows an opposite-side position and calls AddResults once per
' problem type. The data array is filled by Link and read by AddResults, and GetKey reads the key
' lists that Link stores in pair.Results.DBKeys, so Link must run first.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Data
Imports System.Linq
Imports Microsoft.Office.Interop.Excel
Imports System.Text.RegularExpressions
Imports Dorveren.Base
Imports System.Text

Namespace Linkers.DB

    Friend Class RowLinker

        ''' <summary>
        ''' Source/target pair whose ranges, options, header row count and results this linker reads
        ''' and fills.
        ''' </summary>
        Private ReadOnly pair As Pair
        ''' <summary>
        ''' Key tables of both sides: slot 0 is built from the source range and slot 1 from the
        ''' target, matching the SideID indexes used to read them.
        ''' </summary>
        Private ReadOnly data(1) As KeyData

        Public Sub New(ByVal pair As Pair)
            Me.pair = pair
        End Sub

        Friend Sub Link(ByVal ml As MapList)

            ' Both sides use the same header row count, pair.DBRowFinal, so row hdr+1 is the first
            ' data row on each side.
            Dim dbHdrRows(1) As Integer
            For pos As Integer = 0 To 1
                dbHdrRows(pos) = pair.DBRowFinal
            Next pos
            Dim srcKeyCols() As Integer = ml.colPrimary.Select(Function(e) e.src).ToArray
            Dim tgtKeyCols() As Integer = ml.colPrimary.Select(Function(e) e.tgt).ToArray

            If pair.DBOptions.HasFlag(DBOptionFlag.Sort) Then
                ' Sorts only the rows below the header, e.g. a 100-row range with 2 header rows
                ' sorts rows 3 to 100 (98 rows).
                Sort(pair.source.Range.GetRows(dbHdrRows(SideID.src) + 1, pair.source.Range.Rows.Count - dbHdrRows(SideID.src)), srcKeyCols)
                Sort(pair.target.Range.GetRows(dbHdrRows(SideID.tgt) + 1, pair.target.Range.Rows.Count - dbHdrRows(SideID.tgt)), tgtKeyCols)
            End If

            Dim src As IEnumerable(Of DBItem)
            Dim tgt As IEnumerable(Of DBItem)
            Dim dupeSrc As IEnumerable(Of DBItem)
            Dim dupeTgt As IEnumerable(Of DBItem)
            Dim cmp As IEqualityComparer(Of DBItem)
            Dim dupeSrcRes As List(Of DBItem)
            Dim dupeTgtRes As List(Of DBItem)

            Dim KeyGrpDone As Boolean

RestartLinking:
            ' Label target for the restart after grouping: both key tables are rebuilt from the
            ' sheets, so every row index reflects the current row order.
            data(0) = New KeyData(pair.source.Range, srcKeyCols, dbHdrRows(SideID.src), pair.DBOptions.HasFlag(DBOptionFlag.RelaxedKeys))
            data(1) = New KeyData(pair.target.Range, tgtKeyCols, dbHdrRows(SideID.tgt), pair.DBOptions.HasFlag(DBOptionFlag.RelaxedKeys))

            ' These are deferred queries, so every later enumeration sees the current Type values
            ' and rows retyped below drop out of them.
            src = data(SideID.src).Keys.Where(Function(e) e.Type = DBItemType.keyMiss)
            tgt = data(SideID.tgt).Keys.Where(Function(e) e.Type = DBItemType.keyMiss)
            dupeSrc = data(SideID.src).Keys.Where(Function(e) e.Type = DBItemType.dupKey)
            dupeTgt = data(SideID.tgt).Keys.Where(Function(e) e.Type = DBItemType.dupKey)
            cmp = If(pair.DBOptions.HasFlag(DBOptionFlag.RelaxedKeys), _
                      CType(New DBItem.RelaxedKeyCompare, IEqualityComparer(Of DBItem)), _
                      CType(New DBItem.KeyCompare, IEqualityComparer(Of DBItem)))

            ' set duplicate key items in source
            dupeSrcRes = src.Intersect(dupeTgt, cmp).ToList
            For Each itm As DBItem In dupeSrcRes
                itm.Type = DBItemType.dupKey
            Next

            ' set duplicate item in target
            dupeTgtRes = tgt.Intersect(dupeSrc, cmp).ToList
            For Each itm As DBItem In dupeTgtRes
                itm.Type = DBItemType.dupKey
            Next

            ' After KeyData's duplicate pass, rows still typed keyMiss have distinct keys within
            ' one side, so each row joins at most one partner. Header rows carry keys such as
            ' "[Header]" and link with each other, which is why later steps skip the header rows.
            Dim joinSrcTgt = (From sitm As DBItem In src Join titm As DBItem In tgt _
                        On sitm.Key Equals titm.Key Select New With {.src = sitm, .tgt = titm}).ToList
            For Each lnk In joinSrcTgt
                With lnk
                    .src.Type = DBItemType.keyLink
                    .tgt.Type = DBItemType.keyLink
                    ' Each linked row stores the 1-based row index of its partner on the other
                    ' side.
                    .src.IdxOppo = .tgt.Idx
                    .tgt.IdxOppo = .src.Idx
                End With
            Next

            ' Group physically reorders the sheet rows by type, which makes every stored index
            ' stale. The key tables are therefore rebuilt and linking runs again, and KeyGrpDone
            ' keeps that to a single regrouping.
            If pair.DBOptions.HasFlag(DBOptionFlag.Group) And Not KeyGrpDone Then
                For pos As Integer = SideID.src To SideID.tgt
                    Group(pair(CType(pos, SideID)).Range, dbHdrRows(pos), data(pos).Keys)
                Next pos
                KeyGrpDone = True ' group key columns only once
                GoTo RestartLinking ' restart again  after grouping
            End If

            pair.Results.DBKeys(SideID.src) = data(SideID.src).Keys
            pair.Results.DBKeys(SideID.tgt) = data(SideID.tgt).Keys
            ' Every joined pair becomes a row link from source row index to target row index.
            ml.rows.AddRange((From e In joinSrcTgt Select New Link(e.src.Idx, e.tgt.Idx)).ToBaseList)

            ml.rows.Chunk(1024)

            With ml
                ' Every linked row is combined with every linked column to produce one mapped cell
                ' item.
                For Each lnkRow As Base.Line In (From e In .rows Where e.IsLinked)
                    For Each lnkCol As Base.Line In (From e In .cols Where e.IsLinked)
                        .Add(New LnkMapItem(ml, lnkRow, lnkCol))
                    Next lnkCol
                Next lnkRow
            End With

            ' With sorting only, both sides are in key order, so a merge walk can give each
            ' unmatched row the index of the opposite row at its sorted position.
            If pair.DBOptions.HasFlag(DBOptionFlag.Sort) AndAlso Not pair.DBOptions.HasFlag(DBOptionFlag.Group) Then

                Dim compareKeys As New KeySortComparer

                Dim sortKeys(1)() As DBItem

                ' Header rows and duplicate records are left out; with KeySortComparer, rows with
                ' the empty key "@" come last.
                sortKeys(SideID.src) = data(SideID.src).Keys. _
                                            Skip(dbHdrRows(SideID.src)).Where(Function(e) e.Type <> DBItemType.dupRec). _
                                            OrderBy(Function(e) e.Key, compareKeys).ToArray

                sortKeys(SideID.tgt) = data(SideID.tgt).Keys. _
                                            Skip(dbHdrRows(SideID.tgt)).Where(Function(e) e.Type <> DBItemType.dupRec). _
                                            OrderBy(Function(e) e.Key, compareKeys).ToArray

                Dim iSrc As Integer = 0
                Dim iTgt As Integer = 0
                Dim iSrcDupeStart As Integer = 0
                Dim iTgtDupeStart As Integer = 0

                ' Example: sorted source keys a(linked), c and target keys a(linked), b. The
                ' linked pair advances both sides. Then c is greater than b, so b gets c's index
                ' and the walk ends with c's IdxOppo left unchanged.
                Do While iSrc < sortKeys(SideID.src).Count AndAlso iTgt < sortKeys(SideID.tgt).Count

                    If sortKeys(SideID.src)(iSrc).Type = DBItemType.keyLink AndAlso _
                       sortKeys(SideID.tgt)(iTgt).Type = DBItemType.keyLink Then
                        iSrc += 1
                        iTgt += 1
                    Else

                        Select Case compareKeys.Compare(sortKeys(SideID.src)(iSrc).Key, sortKeys(SideID.tgt)(iTgt).Key)

                            Case Is = -1
                                ' The source key sorts before the current target key, so the
                                ' source row gets that target row as its position. Only IdxOppo
                                ' values still at Integer.MaxValue are filled, so positions
                                ' already set, such as from the join, stay unchanged.
                                If sortKeys(SideID.src)(iSrc).IdxOppo = Integer.MaxValue Then sortKeys(SideID.src)(iSrc).IdxOppo = sortKeys(SideID.tgt)(iTgt).Idx
                                iSrc += 1

                            Case Is = 0
                                ' A run of duplicate keys on each side is consumed as a block.
                                ' Every member of the run points at the current opposite row.
                                If sortKeys(SideID.src)(iSrc).Type = DBItemType.dupKey Then
                                    iSrcDupeStart = iSrc
                                    Do While iSrcDupeStart < sortKeys(SideID.src).Count _
                                      AndAlso (sortKeys(SideID.src)(iSrcDupeStart).Type = DBItemType.dupKey _
                                        AndAlso sortKeys(SideID.src)(iSrcDupeStart).Key = sortKeys(SideID.src)(iSrc).Key)
                                        If sortKeys(SideID.src)(iSrcDupeStart).IdxOppo = Integer.MaxValue Then sortKeys(SideID.src)(iSrcDupeStart).IdxOppo = sortKeys(SideID.tgt)(iTgt).Idx
                                        iSrcDupeStart += 1
                                    Loop
                                    ' Stops one before the end of the run because the shared
                                    ' increments below advance past it.
                                    iSrc = iSrcDupeStart - 1

                                    iTgtDupeStart = iTgt
                                    Do While iTgtDupeStart < sortKeys(SideID.tgt).Count _
                                      AndAlso (sortKeys(SideID.tgt)(iTgtDupeStart).Type = DBItemType.dupKey _
                                        AndAlso sortKeys(SideID.tgt)(iTgtDupeStart).Key = sortKeys(SideID.tgt)(iTgt).Key)
                                        If sortKeys(SideID.tgt)(iTgtDupeStart).IdxOppo = Integer.MaxValue Then sortKeys(SideID.tgt)(iTgtDupeStart).IdxOppo = sortKeys(SideID.src)(iSrc).Idx
                                        iTgtDupeStart += 1
                                    Loop
                                    iTgt = iTgtDupeStart - 1

                                Else
                                    If sortKeys(SideID.src)(iSrc).IdxOppo = Integer.MaxValue Then sortKeys(SideID.src)(iSrc).IdxOppo = sortKeys(SideID.tgt)(iTgt).Idx
                                    If sortKeys(SideID.tgt)(iTgt).IdxOppo = Integer.MaxValue Then sortKeys(SideID.tgt)(iTgt).IdxOppo = sortKeys(SideID.src)(iSrc).Idx
                                End If
                                iSrc += 1
                                iTgt += 1

                            ' The target key sorts first, so the target row takes the current
                            ' source row as its position.
                            Case Is = 1
                                If sortKeys(SideID.tgt)(iTgt).IdxOppo = Integer.MaxValue Then sortKeys(SideID.tgt)(iTgt).IdxOppo = sortKeys(SideID.src)(iSrc).Idx
                                iTgt += 1

                        End Select

                    End If
                Loop

            ElseIf pair.DBOptions.HasFlag(DBOptionFlag.Group) Then

                ' Per side, slot type+2 receives the last row index of each row type; this relies
                ' on Group having sorted the rows by type value.
                Dim dupeStartID(1)() As Integer

                ReDim dupeStartID(SideID.src)(4)
                ReDim dupeStartID(SideID.tgt)(4)

                For pos As Integer = 0 To 1

                    ' Both sides use the same header count, so dbHdrRows(SideID.src) fits the
                    ' target side as well.
                    For Each grp In data(pos).Keys.Skip(dbHdrRows(SideID.src)).GroupBy(Function(e) e.Type)
                        dupeStartID(pos)(grp.Key + 2) = grp.Last.Idx
                    Next grp

                    ' Types that do not occur leave a slot at 0, and this fill carries the
                    ' previous boundary forward, e.g. {0,5,0,12,0} becomes {0,5,5,12,12}.
                    For i As Integer = 1 To 4
                        If dupeStartID(pos)(i) < dupeStartID(pos)(i - 1) Then
                            dupeStartID(pos)(i) = dupeStartID(pos)(i - 1)
                        End If
                    Next i

                Next pos

                For pos As SideID = SideID.src To SideID.tgt
                    For dt As DBItemType = DBItemType.keyMiss To DBItemType.dupKey

                        For Each itm In From e As DBItem In data(pos).Keys.Skip(dbHdrRows(pos)) _
                                Where e.Type = dt
                            ' A source row of type t points just past the target's last row of
                            ' type t-1, which is the first target row of the t block. A target row
                            ' of type t points just past the source's last row of type t.
                            itm.IdxOppo = dupeStartID(1 - pos)(dt + 1 + pos) + 1
                        Next itm

                    Next dt

                Next pos

            End If

            ' Results are added in this order: duplicate records, then duplicate keys, then
            ' missing rows.
            AddResults(ml, DBItemType.dupRec, ResultType.DuplicateRec)
            AddResults(ml, DBItemType.dupKey, ResultType.DuplicateKey)
            AddResults(ml, DBItemType.keyMiss, ResultType.MissingRow)

        End Sub

        ''' <summary>
        ''' Turns every row of the given type on both sides into a one-sided row line, a row map
        ''' item and a result entry. Source lines are (own index, opposite index) and target lines
        ''' are (opposite index, own index). Any exception ends the method, and whatever was added
        ''' before it stays in place.
        ''' </summary>
        Private Sub AddResults(ByVal ml As MapList, ByVal dbType As DBItemType, ByVal rsltType As ResultType)
            Try

                Dim l As Base.Line() = (From e In data(SideID.src).Keys Where e.Type = dbType _
                                   Select New Base.Line(e.Idx, e.IdxOppo, 1, 0)).ToArray
                Dim r As Base.Line() = (From e In data(SideID.tgt).Keys Where e.Type = dbType _
                                   Select New Base.Line(e.IdxOppo, e.Idx, 0, 1)).ToArray

                ml.rows.AddRange(l)
                ml.rows.AddRange(r)
                Dim rngSrc = From e In l Select New RowMapItem(ml, e, SideID.src)
                Dim rngTgt = From e In r Select New RowMapItem(ml, e, SideID.tgt)
                ml.AddRange(rngSrc)
                ml.AddRange(rngTgt)

                Dim rSrc = From e In rngSrc Select New ResultMiss(e, rsltType, GetKey(SideID.src, CType(e, RowMapItem)))
                Dim rTgt = From e In rngTgt Select New ResultMiss(e, rsltType, GetKey(SideID.tgt, CType(e, RowMapItem)))
                pair.Results.Items.AddRange(rSrc)
                pair.Results.Items.AddRange(rTgt)

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Builds the key text shown for a result row. e.row.pos(id) is 1-based, so 1 is subtracted
        ''' to index the key list stored by Link. Tabs between key fields become "|". Example: key
        ''' "A&lt;tab&gt;B", IdxDupl 4 and rowOffset 2 give "6  : A|B".
        ''' </summary>
        Public Function GetKey(ByVal id As SideID, ByVal e As MapItem) As String
            Dim itm As DBItem = pair.Results.DBKeys(id)(e.row.pos(id) - 1)
            If itm.IdxDupl <> Integer.MaxValue Then
                Return String.Format("{0,-3}: {1}", itm.IdxDupl + e.lst.rowOffset(id), itm.Key.Replace(vbTab, "|"))
            ElseIf itm.Key = "@" Then
                Return My.Resources.obj_Null
            Else
                Return itm.Key.Replace(vbTab, "|")
            End If
        End Function

        ''' <summary>
        ''' Sorts the given rows on the key columns in column order, comparing text as numbers and
        ''' matching case unless keys are relaxed. Any error is shown in a message box and the sort
        ''' is skipped.
        ''' </summary>
        Private Sub Sort(ByVal dataRange As Range, ByVal cols As IEnumerable(Of Integer))
            Try

                With dataRange.Worksheet.Sort
                    .SortFields.Clear()
                    For Each col As Integer In cols ' sort the same as in db build process except hierarchic addressing is not needed here since we are going to link the db tables
                        ' Excel reports a mixed merge state as DBNull, and a key column with
                        ' merged cells cannot be sorted, so an error naming the worksheet and
                        ' range is raised instead.
                        If IsDBNull(dataRange.GetCols(col, 1).MergeCells) Then Throw New Exception(String.Format("{1,-16}: {2}{0}{3,-16}: {4}{0}{0}{5}{0}{6}", _
                                                                                 vbLf, My.Resources.obj_Worksheet, dataRange.Worksheet.Name, My.Resources.obj_Range, _
                                                                                 dataRange.AddressLocal(0, 0), My.Resources.DBOptionFlag_Sort, My.Resources.Dialog_ErrorDBSortMerged))
                        .SortFields.Add(dataRange.GetArea(1, col, 1, 1), , , , XlSortDataOption.xlSortTextAsNumbers)
                    Next
                    .SetRange(dataRange)
                    .Header = XlYesNoGuess.xlNo
                    .MatchCase = Not pair.DBOptions.HasFlag(DBOptionFlag.RelaxedKeys)
                    .Orientation = XlSortOrientation.xlSortColumns
                    .SortMethod = XlSortMethod.xlPinYin
                    .Apply()
                    .SortFields.Clear()
                End With

            Catch ex As Exception

                UI.Msg(ex.Message, UI.Owner.Excel, System.Windows.MessageBoxImage.Hand, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxResult.OK, "Dorveren 11")

            End Try
        End Sub

        ''' <summary>
        ''' Temporarily adds a column holding each row's numeric type, sorts the data rows on it so
        ''' rows of the same type form contiguous blocks, and removes the column again.
        ''' </summary>
        Private Sub Group(ByVal rng As Range, ByVal hdr As Integer, ByVal keys As List(Of DBItem))

            ' One value per row, header rows included, so each array row lines up with its sheet
            ' row.
            Dim arr(keys.Count - 1, 0) As Double  ' isMiss column is of type double
            For i As Integer = 0 To keys.Count - 1
                arr(i, 0) = CInt(keys(i).Type)
            Next i

            ' For filtered sheets and tables, whole columns are inserted and deleted instead of
            ' shifting cells sideways.
            Dim hasListObject As Boolean = rng.Worksheet.AutoFilterMode OrElse rng.Worksheet.FilterMode OrElse rng.ListObject IsNot Nothing

            If hasListObject Then
                rng.GetCols(1, 1).EntireColumn.Insert()
            Else
                rng.GetCols(1, 1).Insert(XlInsertShiftDirection.xlShiftToRight)
            End If
            ' The helper column sits directly left of rng, addressed as column 0.
            With rng.GetCols(0, 1)
                .NumberFormat = "0"
                .Value2 = arr
            End With

            With rng
                ' Covers the helper column plus all data columns, below the header rows only.
                Dim sortRange As Range = .GetCols(0, .Columns.Count + 1).GetRows(hdr + 1, .Rows.Count - hdr)
                Try
                    With .Worksheet.Sort
                        .SortFields.Clear()
                        .SortFields.Add(sortRange.GetArea(1, 1, 1, 1))
                        .SetRange(sortRange)
                        .Header = XlYesNoGuess.xlNo
                        .MatchCase = False
                        .Orientation = XlSortOrientation.xlSortColumns
                        .SortMethod = XlSortMethod.xlPinYin
                        .Apply()
                        .SortFields.Clear()
                    End With
                Finally
                    If hasListObject Then
                        .GetCols(0, 1).EntireColumn.Delete()
                    Else
                        .GetCols(0, 1).Delete(XlDeleteShiftDirection.xlShiftToLeft)
                    End If
                End Try
            End With
        End Sub

        ''' <summary>
        ''' Holds one DBItem per row of a range, with the row's key text and type. On construction,
        ''' rows sharing a key are split into duplicate records, whose full contents are equal, and
        ''' duplicate keys.
        ''' </summary>
        Private Class KeyData

            Friend rng As Range
            Friend keyCols As Integer()
            Friend numRows As Integer
            Friend numCols As Integer
            Friend Keys As List(Of DBItem)

            ''' <summary>
            ''' Key column values of every row, converted to normalised text so equal cells give
            ''' equal key text.
            ''' </summary>
            Private Class FieldData

                Private Fields(,) As String
                Private ReadOnly numFlds As Integer
                Private ReadOnly numRows As Integer
                Private ReadOnly sb As New StringBuilder(1024)

                ''' <summary>
                ''' Fills Fields(row, key column). Empty cells become empty strings and dates at
                ''' midnight use the short date form. With trimFields, text is trimmed, non-breaking
                ''' spaces become spaces and runs of spaces shrink to one.
                ''' </summary>
                Public Sub New(ByVal parent As KeyData, ByVal trimFields As Boolean)

                    Me.numRows = parent.numRows
                    Me.numFlds = parent.keyCols.Count
                    ReDim Fields(Me.numRows - 1, Me.numFlds - 1)

                    Dim strFld As String
                    Dim dateFld As Date
                    Dim col As Integer = -1, pos As Integer
                    For Each fldID As Integer In parent.keyCols
                        col += 1
                        pos = -1
                        For Each fld As Object In parent.rng.GetCols(fldID, 1).GetValue(False)
                            pos += 1
                            If IsNothing(fld) Then
                                strFld = String.Empty
                            ElseIf TypeOf fld Is Date Then
                                strFld = fld.ToString
                                Try
                                    dateFld = CDate(fld)
                                    If dateFld.TimeOfDay = TimeSpan.Zero Then
                                        strFld = dateFld.ToShortDateString
                                    End If
                                Catch ex As Exception
                                End Try
                            ElseIf TypeOf fld Is Double Then
                                strFld = fld.ToString
                            Else
                                strFld = fld.ToString
                                If trimFields Then
                                    strFld = strFld.Trim
                                    If strFld.Contains(ChrW(&HA0)) Then
                                        strFld = strFld.Replace(ChrW(&HA0), " "c)
                                    End If
                                    If strFld.Contains("  ") Then
                                        strFld = Regex.Replace(strFld, "[ ]{2,}", " ")
                                    End If
                                End If
                                ' Longer text is cut to its first 256 characters, so rows that
                                ' differ only after that get the same key.
                                If strFld.Length > 256 Then ' maximum column width is 255
                                    strFld = strFld.Substring(0, 256) ' discard remaining chars for db processing (key is converted to string (memo) for creation of output database)
                                End If
                            End If
                            Fields(pos, col) = strFld
                        Next fld
                    Next fldID

                End Sub

                ''' <summary>
                ''' Joins the row's key fields with a trailing tab after each one. If only tabs were
                ''' appended, all fields were empty and "@" is returned. Example with two fields:
                ''' "A","" gives "A&lt;tab&gt;&lt;tab&gt;", length 3, which becomes "A&lt;tab&gt;";
                ''' "","" gives length 2, which becomes "@".
                ''' </summary>
                Public Function PrimaryKey(ByVal iPos As Integer, ByVal ignoreCase As Boolean) As String

                    sb.Length = 0
                    For col As Integer = 0 To Me.numFlds - 1
                        sb.Append(Fields(iPos, col))
                        sb.Append(ControlChars.Tab)
                    Next col
                    If sb.Length = Me.numFlds Then
                        Return "@"
                    End If
                    ' Drops the trailing tab after the last field.
                    sb.Length -= 1

                    ' convert if needed
                    Return If(ignoreCase, sb.ToString.ToLower, sb.ToString)

                End Function

                ''' <summary>
                ''' Releases the field table and buffer; PrimaryKey cannot be used afterwards.
                ''' </summary>
                Public Sub EraseFields()
                    Fields = Nothing
                    sb.Clear()
                End Sub

            End Class

            ''' <summary>
            ''' Pairs a row item with the hash of its full row contents during duplicate detection;
            ''' ToString shows index, hash in hex and key.
            ''' </summary>
            Private Class DupItem
                Friend ReadOnly Item As DBItem
                Friend Hash As Integer
                Public Sub New(ByVal itm As DBItem)
                    Me.Item = itm
                End Sub
                Public Overrides Function ToString() As String
                    Return String.Format("pos:{0,9} hash:{1,9:x8} key:{2}", Me.Item.Idx, Me.Hash, Me.Item.Key)
                End Function
            End Class

            ''' <summary>
            ''' Requires hdr of at least 1, since Keys(hdr - 1) is written. Row items carry 1-based
            ''' indexes that match the sheet rows of rng.
            ''' </summary>
            Public Sub New(ByVal rng As Range, ByVal keyCols As Integer(), ByVal hdr As Integer, ByVal keysRelaxed As Boolean)
                Me.rng = rng
                Me.numRows = rng.Rows.Count
                Me.numCols = rng.Columns.Count
                Me.keyCols = keyCols
                Me.Keys = New List(Of DBItem)(numRows)

                With New FieldData(Me, keysRelaxed)
                    For pos As Integer = 0 To Me.numRows - 1
                        Me.Keys.Add(New DBItem(pos + 1, .PrimaryKey(pos, keysRelaxed)))
                    Next pos
                End With
                ' Header rows get unique fixed keys, e.g. with hdr 3 rows 1 and 2 become
                ' "[Header1]" and "[Header2]" and row 3 becomes "[Header]".
                Me.Keys(hdr - 1).Key = "[Header]"
                For k As Integer = 1 To hdr - 1
                    Me.Keys(k - 1).Key = String.Format("[Header{0}]", k)
                Next k

                ' Only key values occurring more than once need the full-row comparison below.
                Dim alG As IEnumerable(Of IGrouping(Of String, DBItem)) = Me.Keys.GroupBy(Function(f) f.Key).Where(Function(f) f.Count > 1)

                If alG.Any Then

                    Dim alGr As List(Of DBItem) = alG.SelectMany(Function(e) e).ToList
                    Dim dupl As New List(Of DupItem) ' all duplicate rows

                    Try

                        Dim sb As New StringBuilder(65536)

                        ' Reads rows in blocks of 1024 to limit sheet access. Row 1025 falls in
                        ' block 1, so gi is 1024 and it is found at v(1, col) in the 1-based value
                        ' array.
                        For Each grp In alGr.GroupBy(Function(g) (g.Idx - 1) \ 1024)

                            Dim gi As Integer = grp.Key * 1024
                            Dim ol As Integer
                            Dim v As Object(,) = rng.GetRows(gi + 1, 1024).GetValue2(True)

                            For Each itm In grp
                                Try
                                    sb.Clear()
                                    ol = 0
                                    For col As Integer = 1 To Me.numCols
                                        If v(itm.Idx - gi, col) Is Nothing Then
                                            ol += 1
                                        Else
                                            ' Each non-empty cell adds its column number, a type
                                            ' letter and its value, so rows with equal signatures
                                            ' have equal contents.
                                            sb.Append(col)
                                            Select Case Type.GetTypeCode(v(itm.Idx - gi, col).GetType)
                                                Case TypeCode.Double : sb.Append("d")
                                                Case TypeCode.Boolean : sb.Append("b")
                                                Case TypeCode.String : sb.Append("s")
                                                Case Else : sb.Append("x")
                                            End Select
                                            sb.Append(CStr(v(itm.Idx - gi, col)))
                                        End If
                                    Next col
                                Catch ex As Exception
                                End Try

                                Dim dup As New DupItem(itm)
                                ' A row whose cells are all empty becomes a duplicate record with
                                ' the null text as its key; its hash stays 0, which keeps it out
                                ' of the grouping below.
                                If ol = Me.numCols Then
                                    dup.Item.Key = My.Resources.obj_Null
                                    dup.Item.Type = DBItemType.dupRec
                                Else
                                    dup.Hash = sb.ToString.GetHashCode
                                End If

                                dupl.Add(dup)

                            Next itm
                        Next grp

                    Catch ex As Exception
                    End Try

                    ' set duplicate items
                    For Each grp In dupl.GroupBy(Function(e) e.Hash).Where(Function(gg) gg.Key <> 0)

                        ' Rows with equal content hashes are the same record: the first one keeps
                        ' its type and the others become dupRec pointing to it through IdxDupl.
                        If grp.Count = 1 Then
                            If grp.First.Item.Type = DBItemType.dupRec Then grp.First.Item.Type = DBItemType.keyMiss
                        Else
                            Dim mtchBase As Integer = grp.First.Item.Idx
                            For Each item As DupItem In grp.Skip(1)
                                With item.Item
                                    .IdxDupl = mtchBase
                                    .Type = DBItemType.dupRec
                                End With
                            Next item
                        End If
                    Next grp

                    ' Rows still typed keyMiss after that share a key without being identical
                    ' records. Example: rows 5, 8 and 9 share key "A" and row 8 equals row 5, so
                    ' row 8 is dupRec and rows 5 and 9 become dupKey, with IdxDupl 5 on row 9.
                    Dim numDupes As IEnumerable(Of DBItem) = alG.SelectMany(Function(e) e).Where(Function(e) e.Type = DBItemType.keyMiss)

                    For Each grp In numDupes.GroupBy(Function(g) g.Key)
                        If grp.Count <> 1 Then
                            grp.First.Type = DBItemType.dupKey
                            Dim mtchBase As Integer = grp.First.Idx
                            For Each item As DBItem In grp.Skip(1)
                                With item
                                    .IdxDupl = mtchBase
                                    .Type = DBItemType.dupKey
                                End With
                            Next item
                        End If
                    Next grp ' grpDupl

                End If

            End Sub

        End Class

        ''' <summary>
        ''' Orders key texts with String.Compare, except that the all-empty key "@" sorts after
        ''' every other key.
        ''' </summary>
        Private Class KeySortComparer
            Implements IComparer(Of String)

            Public Sub New()
            End Sub

            Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare

                If (x = "@") Xor (y = "@") Then
                    Return If(x = "@", 1, -1)
                Else
                    Return String.Compare(x, y)
                End If

            End Function

        End Class

    End Class

End Namespace
