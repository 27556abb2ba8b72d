' Keeps one row or column of a two-sided sheet comparison in step by carrying cell content and
' formatting from one side to the other in Excel. An item holds its MapList and a row or column
' line, and subclasses give its length and range per side. Insert and Delete change the list's
' line lengths, while Transfer walks the lines that cross this item, copying every cell through
' UpdateFormula, which writes content first and formats only after content succeeds. Merge,
' comment and clipboard-based format helpers work one cell pair at a time. COM range objects are
' released as soon as each step is done with them.
Imports Microsoft.Office.Interop

Namespace Linkers
    ''' <summary>
    ''' Serializable and hidden from COM; the class can only be used through ColMapItem or
    ''' RowMapItem-style subclasses that supply ID, Len and Rng.
    ''' </summary>
    <Serializable()> <System.Runtime.InteropServices.ComVisible(False)>
    Friend MustInherit Class MapItem
        ''' <summary>
        ''' The shared map this item belongs to; Insert, Delete and Transfer read and change its
        ''' rows, cols, shift flags and pair results.
        ''' </summary>
        Friend ReadOnly lst As MapList
        ''' <summary>
        ''' An item with only col set is treated as a column item and one with only row set as a row
        ''' item; Insert and Delete do nothing when both or neither are set.
        ''' </summary>
        Friend ReadOnly row, col As Base.Line

        Friend MustOverride ReadOnly Property ID As SideID

        ''' <summary>
        ''' Count of rows or columns this item spans on the given side; zero means the line is
        ''' absent there.
        ''' </summary>
        Friend MustOverride ReadOnly Property Len(id As SideID) As Integer
        ''' <summary>
        ''' Default property, so item(id) yields the Excel range for that side; Transfer releases
        ''' the ranges it gets from here.
        ''' </summary>
        Default Friend MustOverride ReadOnly Property Rng(id As SideID) As Excel.Range

        Friend Sub New(lst As MapList, row As Base.Line, col As Base.Line)
            Me.lst = lst
            Me.row = row
            Me.col = col
        End Sub

        'added/removed col/row
        Public Function Insert(id As SideID) As Boolean
            ' Only a line missing on side id (length 0) but present on the other side (1 - id) is
            ' inserted; it gets the other side's length, e.g. Len(0)=0 and Len(1)=3 with id=0 asks
            ' the list to set length 3 on side 0.
            If Me.Len(id) = 0 AndAlso Me.Len(1 - id) > 0 Then
                If col IsNot Nothing AndAlso row Is Nothing Then Return lst.UpdateCols(col, id, Me.Len(1 - id))
                If row IsNot Nothing AndAlso col Is Nothing Then Return lst.UpdateRows(row, id, Me.Len(1 - id))
            End If
            Return False
        End Function
        ''' <summary>
        ''' Deletion needs the line to exist on side id and sets its length there to 0 through the
        ''' same list update that Insert uses.
        ''' </summary>
        Public Function Delete(id As SideID) As Boolean
            If Me.Len(id) > 0 Then
                If col IsNot Nothing AndAlso row Is Nothing Then Return lst.UpdateCols(col, id, 0)
                If row IsNot Nothing AndAlso col Is Nothing Then Return lst.UpdateRows(row, id, 0)
            End If
            Return False
        End Function

        'mass transfer / merge
        Public Function Transfer(idTo As SideID) As Boolean
            'cell update across intersecting rows && columns

            Dim rslt As Boolean = True
            ' All four ranges start as Nothing so the Finally block can release whichever were
            ' created before a failure.
            Dim fmRgSrc As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim fmRgTo As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim toRgSrc As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim toRgTo As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                fmRgTo = Me.Rng(idTo)
                fmRgSrc = Me.Rng(1 - idTo)

                ' The smaller cell count of the two sides is the total used for progress
                ' reporting.
                Dim tl = Math.Min(fmRgTo.Cells.Count, fmRgSrc.Cells.Count)

                ' Status interval: over 25000 cells it reports every 5000, over 5000 every 1000,
                ' otherwise every tl cells, so a 3000-cell item reports once after its last full
                ' row.
                Dim tshdOffset = If(tl > 25000, 5000, If(tl > 5000, 1000, tl))
                Dim offsetCntr = 0

                Dim updCounter As Int32 = 0 'a seed for status update

                Dim lns As IEnumerable(Of Base.Line)

                'metric will check data entry area updates, not header cells, to get an idea of update speed. Hdr part is much smaller
                If TypeOf Me Is ColMapItem Then
                    'update col widths first!

                    For j = 1 To fmRgSrc.Columns.Count
                        ' Column widths are copied one column at a time before any cell is
                        ' written, for column items only.
                        fmRgTo.GetCols(j, 1).ColumnWidth = fmRgSrc.GetCols(j, 1).ColumnWidth
                    Next j
                    ' Only crossing rows that exist on the target side and have the same length on
                    ' both sides take part, so cells pair up one to one.
                    lns = lst.rows.Where(Function(f) f.len(idTo) > 0 AndAlso f.len(0) = f.len(1))


                Else
                    ' A row item walks the crossing columns, with the same rule of target presence
                    ' and equal length on both sides.
                    lns = lst.cols.Where(Function(f) f.len(idTo) > 0 AndAlso f.len(0) = f.len(1))
                End If

                For Each ln In lns
                    If TypeOf Me Is ColMapItem Then
                        ' For a column item each crossing row is cut from both ranges at that
                        ' row's position and length on its own side.
                        toRgTo = fmRgTo.GetRows(ln.pos(idTo), ln.len(idTo))
                        toRgSrc = fmRgSrc.GetRows(ln.pos(1 - idTo), ln.len(1 - idTo))
                    Else
                        toRgTo = fmRgTo.GetCols(ln.pos(idTo), ln.len(idTo))
                        toRgSrc = fmRgSrc.GetCols(ln.pos(1 - idTo), ln.len(1 - idTo))
                    End If

                    ' Cell pairs are matched by their offset inside the two blocks; equal lengths
                    ' from the filter keep the offsets aligned.
                    For rw = 1 To toRgSrc.Rows.Count
                        For cl = 1 To toRgSrc.Columns.Count
                            ' A failed cell marks the whole transfer as failed but the loop goes
                            ' on; failed cells are not counted toward the progress interval.
                            If Not UpdateFormula(toRgSrc.Cells(rw, cl), toRgTo.Cells(rw, cl), idTo, True) Then
                                rslt = False
                                Continue For
                            End If
                            offsetCntr += 1

                        Next cl

                        ' Progress is checked once per row, so the real interval can overshoot
                        ' tshdOffset by up to one row of cells; updCounter is passed before this
                        ' batch is added.
                        If offsetCntr >= tshdOffset Then
                            My.Globals.Status(My.Resources.Resources.Status_Updating, My.Settings.UpdateOptions.ToString, updCounter, tl)

                            updCounter += offsetCntr
                            offsetCntr = 0
                        End If
                    Next rw

                    'highlight new cells... passing excel range type to prevent creating additional new overloads in the MACRO and make calling Excel by token easier
                    If lst.pair.Results.Status.IsHighlighted Then
                        If TypeOf Me Is ColMapItem Then
                            ' The transferred block is colored through a macro with the
                            ' missing-column color for the source side, sending its worksheet and
                            ' relative address rather than a range object.
                            My.Macros.Run(My.Macros.SetColorAdr, New Object() {toRgTo.Worksheet, New String() {toRgTo.Address(0, 0)}, My.Globals.sy.Colors.GetColor(ResultType.MissingCol, 1 - idTo)})
                        ElseIf TypeOf Me Is RowMapItem Then
                            My.Macros.Run(My.Macros.SetColorAdr, New Object() {toRgTo.Worksheet, New String() {toRgTo.Address(0, 0)}, My.Globals.sy.Colors.GetColor(ResultType.MissingRow, 1 - idTo)})
                        End If

                    End If
                    ' Each crossing block is released at the end of its pass; the Finally block
                    ' releases the last ones again in case an exception cut the loop short.
                    ExcelExtensions.COMRelease(toRgTo) : ExcelExtensions.COMRelease(toRgSrc)
                Next ln
            Catch ex As Exception
                ' Any exception stops the walk and returns False; cells already written stay
                ' written.
                rslt = False
            Finally
                ExcelExtensions.COMRelease(toRgTo) : ExcelExtensions.COMRelease(toRgSrc)
                ExcelExtensions.COMRelease(fmRgTo) : ExcelExtensions.COMRelease(fmRgSrc)
            End Try
            Return rslt

        End Function

#Region "UpdFormula"
        ''' <summary>
        ''' Formats are copied only if content was written; both cells are released here, so callers
        ''' pass fresh cell objects and must not reuse them.
        ''' </summary>
        Public Function UpdateFormula(fmCell As Excel.Range, toCell As Excel.Range, idTo As SideID, IsTransfer As Boolean) As Boolean
            Dim rslt As Boolean
            Try

                ' The returned value stays False if content or formats fail or an exception is
                ' caught.
                rslt = UpdateFormulas_Content(fmCell, toCell, idTo, IsTransfer)
                If rslt Then 'transfer content successful, proceed to formats
                    rslt = UpdateFormulas_Formats(fmCell, toCell, idTo, IsTransfer)
                End If
                ExcelExtensions.COMRelease(fmCell)
                ExcelExtensions.COMRelease(toCell)
            Catch ex As Exception
            End Try


            Return rslt
        End Function

        ''' <summary>
        ''' Writes the source cell's formula or value into the target cell and returns True when
        ''' done; any exception falls into the empty Catch and the function returns the default
        ''' False.
        ''' </summary>
        Public Function UpdateFormulas_Content(fmCell As Excel.Range, toCell As Excel.Range, idTo As SideID, IsTransfer As Boolean) As Boolean


            Dim updateEmptyCells As Boolean = My.Settings.UpdateEmptyCells
            ' Despite its name toFmt holds the source cell's number format, which the target gets
            ' at the end whenever it differs from what the target held during the write.
            Dim toFmt As String = fmCell.NumberFormat
            Dim frFmt = "General"
            ' A text-formatted target ("@") would store a formula or number as plain text, so such
            ' targets are set to General for the write.
            Dim toAsStr As Boolean = toCell.NumberFormat = "@"

            Try

                If fmCell.HasFormula Then

                    'update formula

                    'store hidden status for formulas
                    Dim fmH = fmCell.FormulaHidden

                    If Not fmCell.HasArray Then 'not array formula

                        If toAsStr Then
                            'temporally convert formula defined as string to general
                            toCell.NumberFormat = frFmt
                        Else
                            ' For a non-text target frFmt records its current format; e.g. source
                            ' "0.00", target "@": target becomes General, the formula is written,
                            ' then "0.00" differs from "General" so the target gets "0.00".
                            frFmt = toCell.NumberFormat
                        End If

                        ' The source's FormulaHidden flag is cleared while its formula is read and
                        ' set back afterwards.
                        If fmH Then fmCell.FormulaHidden = False

                        ' When rows or columns have shifted between the sides, references are
                        ' rebuilt from the source side's view by Base.Formula; if that throws, the
                        ' R1C1 form is copied instead, which keeps relative offsets.
                        If lst.rowsShifted OrElse lst.colsShifted Then
                            Try
                                toCell.Formula = New Base.Formula(fmCell, True, False, Me.lst, 1 - idTo).fml(0)
                            Catch ex As Exception
                                toCell.FormulaR1C1 = fmCell.FormulaR1C1
                            End Try
                        Else
                            ' With no shift, the R1C1 formula keeps the same relative references
                            ' at the target position.
                            toCell.FormulaR1C1 = fmCell.FormulaR1C1

                        End If

                        'restore hidden status
                        If fmH Then fmCell.FormulaHidden = True

                        If toFmt <> frFmt Then
                            'restore toFrmt
                            toCell.NumberFormat = toFmt
                        End If
                    Else

                        ' An array formula is copied only when the given source range covers its
                        ' whole CurrentArray; cells inside a larger array are skipped.
                        If fmCell.HasArray And fmCell.CurrentArray.Count = fmCell.Count Then
                            If fmH Then fmCell.FormulaHidden = False


                            If toAsStr Then
                                'temporally convert formula defined as string to general
                                toCell.NumberFormat = frFmt
                            Else
                                frFmt = toCell.NumberFormat
                            End If

                            toCell.FormulaArray = fmCell.FormulaArray

                            If toFmt <> frFmt Then
                                'restore toFrmt
                                toCell.NumberFormat = toFmt
                            End If

                            'restore hidden status
                            If fmH Then fmCell.FormulaHidden = True
                        Else
                            'nothing to do here, array has already been updated, skip
                        End If

                    End If

                Else   'static content

                    ' An empty source clears the target only during a transfer or when
                    ' UpdateEmptyCells is set, with the same text-format handling as formulas.
                    If fmCell.Value() Is Nothing Then
                        If IsTransfer OrElse updateEmptyCells Then
                            'clear toCell: hidden/merged will throw an exception

                            If toAsStr Then
                                'temporally convert formula defined as string to general
                                toCell.NumberFormat = frFmt
                            Else
                                frFmt = toCell.NumberFormat
                            End If

                            toCell.Value = Nothing

                            If toFmt <> frFmt Then
                                'restore toFrmt
                                toCell.NumberFormat = toFmt
                            End If


                        End If
                    Else

                        ' Value2 gives the raw variant type: strings, numbers and booleans, or an
                        ' Int32 code for cell error values.
                        Select Case VarType(fmCell.Value2)

                            Case VariantType.Empty
                                If IsTransfer OrElse updateEmptyCells Then
                                    'clear toCell: hidden/merged will throw an exception

                                    If toAsStr Then
                                        'temporally convert formula defined as string to general
                                        toCell.NumberFormat = frFmt
                                    Else
                                        frFmt = toCell.NumberFormat
                                    End If

                                    toCell.Value = Nothing

                                    If toFmt <> frFmt Then
                                        'restore toFrmt
                                        toCell.NumberFormat = toFmt
                                    End If

                                End If


                            Case VariantType.String 'string value: make sure that toCell is string too
                                ' An empty string is skipped unless transferring or empty-cell
                                ' updates are enabled.
                                If fmCell.Value2 = "" AndAlso (Not IsTransfer AndAlso Not updateEmptyCells) Then
                                    'do nothing 
                                Else
                                    ' String values force a text format on the target so
                                    ' numeric-looking strings are not converted.
                                    frFmt = "@"
                                    If Not toAsStr Then toCell.NumberFormat = frFmt

                                    ' With no prefix character on either cell, a value that itself
                                    ' starts with an apostrophe gets one more so Excel keeps the
                                    ' leading apostrophe as content, and the target's formats are
                                    ' then cleared.
                                    If String.IsNullOrEmpty(fmCell.PrefixCharacter) AndAlso String.IsNullOrEmpty(toCell.PrefixCharacter) Then
                                        Dim v = fmCell.Value
                                        If v.StartsWith("'") Then
                                            toCell.Value = "'" & v
                                            toCell.ClearFormats()
                                        Else
                                            toCell.Value = v
                                        End If

                                    Else
                                        ' When a prefix character is present, TransitionNavigKeys
                                        ' is turned on only for this write and turned back off if
                                        ' it was off before, and the target is emptied first.
                                        Dim tns = My.Globals.xl.TransitionNavigKeys
                                        If Not tns Then My.Globals.xl.TransitionNavigKeys = True
                                        toCell.ClearContents()
                                        toCell.Value = fmCell.PrefixCharacter & fmCell.Value
                                        If Not tns Then My.Globals.xl.TransitionNavigKeys = False


                                    End If

                                    'restore locs
                                    If toFmt <> frFmt Then toCell.NumberFormat = toFmt

                                End If

                            ' Numbers and booleans are written through Value rather than Value2,
                            ' with the same temporary General format for text targets.
                            Case VariantType.Double, VariantType.Boolean  'numeric values

                                If toAsStr Then
                                    toCell.NumberFormat = frFmt
                                Else
                                    frFmt = toCell.NumberFormat
                                End If

                                toCell.Value = fmCell.Value

                                If toFmt <> frFmt Then toCell.NumberFormat = toFmt

                            ' The Int32 error code is wrapped in ErrorWrapper so COM passes it as
                            ' an error value and Excel shows the error itself rather than a
                            ' number.
                            Case VariantType.Integer 'cell error value
                                toCell.NumberFormat = frFmt
                                toCell.Value = New System.Runtime.InteropServices.ErrorWrapper(fmCell.Value)
                                toCell.NumberFormat = toFmt
                        End Select

                    End If

                End If

                Return True

            Catch ex As Exception
            End Try


        End Function

        ''' <summary>
        ''' Copies font, fill and borders during a transfer depending on the UpdateOptions setting,
        ''' then alignment and merge state in every case; returns True unless the outer Catch is
        ''' reached, which yields the default False.
        ''' </summary>
        Public Function UpdateFormulas_Formats(fmCell As Excel.Range, toCell As Excel.Range, idTo As SideID, IsTransfer As Boolean) As Boolean

            Try
                'copy format
                If IsTransfer Then

                    ' Basic leaves the flags at zero, so only alignment and merge handling run.
                    Dim flags As UpdFlags = Nothing

                    Select Case My.Settings.UpdateOptions
                        Case UpdateOptions.Medium
                            flags = UpdFlags.Interior
                        Case UpdateOptions.Full
                            flags = UpdFlags.Font Or UpdFlags.Interior Or UpdFlags.Borders
                        Case UpdateOptions.Basic 'nothing to be done, basic transfer includes only content
                    End Select

                    ' While results are highlighted, Interior is removed from the flags so the
                    ' target's fill is left as is; Full (7) becomes Font plus Borders (5).
                    If lst.pair.Results.Status.IsHighlighted AndAlso flags.HasFlag(UpdFlags.Interior) Then flags -= UpdFlags.Interior

                    If flags.HasFlag(UpdFlags.Font) Then
                        Dim frFn As Excel.Font = Nothing
                        Dim toFn As Excel.Font = Nothing
                        Try
                            frFn = fmCell.Font
                            toFn = toCell.Font
                            ' Each font property is written only when it differs, avoiding
                            ' needless COM writes.
                            If toFn.Name <> frFn.Name Then toFn.Name = frFn.Name
                            If toFn.Size <> frFn.Size Then toFn.Size = frFn.Size
                            If toFn.Bold <> frFn.Bold Then toFn.Bold = frFn.Bold
                            If toFn.Italic <> frFn.Italic Then toFn.Italic = frFn.Italic

                            ' A negative ColorIndex is one of Excel's automatic or none constants
                            ' and is copied as an index rather than as a color.
                            If frFn.ColorIndex < 0 Then
                                If toFn.ColorIndex <> frFn.ColorIndex Then toFn.ColorIndex = frFn.ColorIndex
                            ElseIf toFn.Color <> frFn.Color Then
                                ' In this branch the source ColorIndex is not negative, so fmClr
                                ' is always the negated ThemeClr result; when that is negative and
                                ' differs from the target's, the theme color and tint are copied,
                                ' otherwise the plain RGB color.
                                Dim fmClr = If(frFn.ColorIndex < 0, frFn.Color, -ThemeClr(frFn))
                                Dim toClr = If(toFn.ColorIndex < 0, toFn.Color, -ThemeClr(toFn))
                                If fmClr < 0 AndAlso toClr <> fmClr Then
                                    toFn.ThemeColor = -fmClr
                                    toFn.TintAndShade = frFn.TintAndShade
                                Else
                                    toFn.Color = frFn.Color
                                End If
                            End If


                        Catch ex As Exception
                        Finally
                            ExcelExtensions.COMRelease(frFn) : ExcelExtensions.COMRelease(toFn)
                        End Try
                    End If

                    If flags.HasFlag(UpdFlags.Interior) Then
                        Dim frIn As Excel.Interior = Nothing
                        Dim toIn As Excel.Interior = Nothing
                        Try
                            frIn = fmCell.Interior
                            toIn = toCell.Interior

                            ' Fill colors follow the same index, theme or RGB choice as font
                            ' colors.
                            If frIn.ColorIndex < 0 Then
                                If toIn.ColorIndex <> frIn.ColorIndex Then toIn.ColorIndex = frIn.ColorIndex
                            ElseIf toIn.Color <> frIn.Color Then
                                Dim fmClr = If(frIn.ColorIndex < 0, frIn.Color, -ThemeClr(frIn))
                                Dim toClr = If(toIn.ColorIndex < 0, toIn.Color, -ThemeClr(toIn))
                                If fmClr < 0 AndAlso toClr <> fmClr Then
                                    toIn.ThemeColor = -fmClr
                                    toIn.TintAndShade = frIn.TintAndShade
                                Else
                                    toIn.Color = frIn.Color
                                End If
                            End If

                        Catch ex As Exception
                        Finally
                            ExcelExtensions.COMRelease(frIn) : ExcelExtensions.COMRelease(toIn)
                        End Try
                    End If

                    If flags.HasFlag(UpdFlags.Borders) Then

                        Dim frBx As Excel.Borders = Nothing
                        Dim toBx As Excel.Borders = Nothing
                        Try
                            frBx = fmCell.Borders
                            toBx = toCell.Borders

                            ' Excel returns DBNull for LineStyle when the four edges differ; a
                            ' single value lets all borders be set at once.
                            Dim fmV = frBx.LineStyle

                            If Not IsDBNull(fmV) Then 'entire borders
                                If IsDBNull(toBx.LineStyle) OrElse toBx.LineStyle <> fmV Then toBx.LineStyle = fmV

                                fmV = frBx.Weight
                                ' Weight and color are each skipped when the source reports DBNull
                                ' for them.
                                If Not IsDBNull(fmV) AndAlso (IsDBNull(toBx.Weight) OrElse toBx.Weight <> fmV) Then toBx.Weight = fmV


                                fmV = frBx.Color
                                If Not IsDBNull(fmV) AndAlso (IsDBNull(toBx.Color) OrElse toBx.Color <> fmV) Then

                                    If frBx.ColorIndex < 0 Then
                                        If toBx.ColorIndex <> frBx.ColorIndex Then toBx.ColorIndex = frBx.ColorIndex

                                    ElseIf toBx.Color <> frBx.Color Then
                                        Dim fmClr = If(frBx.ColorIndex < 0, frBx.Color, -ThemeClr(frBx))
                                        Dim toClr = If(toBx.ColorIndex < 0, toBx.Color, -ThemeClr(toBx))
                                        If fmClr < 0 AndAlso toClr <> fmClr Then
                                            toBx.ThemeColor = -fmClr
                                            toBx.TintAndShade = frBx.TintAndShade
                                        Else
                                            toBx.Color = frBx.Color
                                        End If

                                    End If

                                End If

                            Else 'per side border types

                                ' With mixed edges only the four outer edges are copied one by
                                ' one; diagonal and inside borders are not touched.
                                Dim fmLst = New Excel.XlBordersIndex() {Excel.XlBordersIndex.xlEdgeTop, Excel.XlBordersIndex.xlEdgeBottom, Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight}
                                For Each i In fmLst
                                    Dim frBx1 As Excel.Border = Nothing
                                    Dim toBx1 As Excel.Border = Nothing
                                    Try
                                        frBx1 = frBx(i)
                                        toBx1 = toBx(i)

                                        If toBx1.LineStyle <> frBx1.LineStyle Then toBx1.LineStyle = frBx1.LineStyle
                                        ' Weight and color are copied only for edges that have a
                                        ' line.
                                        If frBx1.LineStyle <> Excel.XlLineStyle.xlLineStyleNone Then
                                            If toBx1.Weight <> frBx1.Weight Then toBx1.Weight = frBx1.Weight

                                            If frBx1.ColorIndex < 0 Then
                                                If toBx1.ColorIndex <> frBx1.ColorIndex Then toBx1.ColorIndex = frBx1.ColorIndex

                                            ElseIf toBx1.Color <> frBx1.Color Then
                                                Dim fmClr = If(frBx1.ColorIndex < 0, frBx1.Color, -ThemeClr(frBx1))
                                                Dim toClr = If(toBx1.ColorIndex < 0, toBx1.Color, -ThemeClr(toBx1))
                                                If fmClr < 0 AndAlso toClr <> fmClr Then
                                                    toBx1.ThemeColor = -fmClr
                                                    toBx1.TintAndShade = frBx1.TintAndShade
                                                Else
                                                    toBx1.Color = frBx1.Color
                                                End If

                                            End If

                                        End If
                                    Finally
                                        ' Each edge object is released after use even when copying
                                        ' it throws, which the outer Catch then absorbs.
                                        ExcelExtensions.COMRelease(frBx1) : ExcelExtensions.COMRelease(toBx1)
                                    End Try
                                Next


                            End If

                        Catch ex As Exception
                        Finally
                            ExcelExtensions.COMRelease(toBx) : ExcelExtensions.COMRelease(frBx)
                        End Try
                    End If

                End If

                Try
                    ' Alignment, wrap and indent are copied for both transfers and plain updates;
                    ' a failure here is ignored and does not change the result.
                    If toCell.HorizontalAlignment <> fmCell.HorizontalAlignment Then toCell.HorizontalAlignment = fmCell.HorizontalAlignment
                    If toCell.VerticalAlignment <> fmCell.VerticalAlignment Then toCell.VerticalAlignment = fmCell.VerticalAlignment

                    If toCell.WrapText <> fmCell.WrapText Then toCell.WrapText = fmCell.WrapText
                    If toCell.IndentLevel <> fmCell.IndentLevel Then toCell.IndentLevel = fmCell.IndentLevel
                Catch ex As Exception
                    'this could cause errors in some random cases, not worth throwig a new exception...
                End Try

                'extend target merge cell if range is merged
                Try
                    ' Merge handling runs only when the source is merged and the target is not.
                    If fmCell.MergeCells AndAlso Not toCell.MergeCells() Then
                        If Not IsTransfer Then
                            '1. merge if fmCell is the  top - left cell of the merge area: meaning if mc is a 'subsidiary' merged cell we don't want to mess with the master merge area
                            If fmCell.Address() = fmCell.MergeArea.FirstCell().Address() Then
                                With fmCell.MergeArea
                                    toCell.Resize(.Rows.Count(), .Columns.Count()).Merge()
                                End With
                            Else
                                '2. do nothing, fm is a subsidiary merge cell, where pipe contentation goes, will also apply to formats, but it's a super edge case we can ignore for now

                            End If

                        Else 'in case of IsTransfer(), we still need to handle the pipe tx and merge, where target matrix's top left corner cell is not merged

                            ' A source cell inside a merge area but not at its top-left first gets
                            ' the area's top-left content written into the target, since merged
                            ' cells hold their value there.
                            If fmCell.Address() <> fmCell.MergeArea.FirstCell().Address() Then
                                'call update formulas again on the top left corner cell of the merge area
                                'fm cell is not the top left corner of the merge area, Update it first
                                UpdateFormulas_Content(fmCell.MergeArea.FirstCell, toCell, idTo, True)
                            End If

                            If fmCell.MergeArea.Columns.Count > 1 OrElse fmCell.MergeArea.Rows.Count > 1 Then
                                'there is a merge range involed, see if freespace to the right/bellow exists, extend merge

                                Dim clrNdx As Int32 = 0
                                Dim rwNdx As Int32 = 0

                                ' Looks back along the row as far as the source lies from the
                                ' merge area's left edge; clrNdx ends at the farthest earlier
                                ' target cell holding the same value, and a failing lookup stops
                                ' the search.
                                For c = 1 To fmCell.Column - fmCell.MergeArea.Column
                                    'look back and check for update collission
                                    Try
                                        ' Cells(1, 1 - c) is c columns to the left of the target;
                                        ' a merged neighbour is compared by its first cell's
                                        ' value.
                                        Dim bkCel As Excel.Range = toCell.Cells(1, 1 - c)
                                        Dim bkExist = If(bkCel.MergeCells, bkCel.FirstCell.Value2, bkCel.Value2)
                                        If bkExist IsNot Nothing AndAlso bkExist = toCell.Value2 Then
                                            clrNdx = c
                                        End If
                                    Catch ex As Exception
                                        Exit For
                                    End Try
                                Next c

                                ' The same look-back runs upward, as far as the source lies below
                                ' the merge area's top row.
                                For r = 1 To fmCell.Row - fmCell.MergeArea.Row
                                    'look back and check for update collission
                                    Try
                                        Dim bkCel As Excel.Range = toCell.Cells(1 - r, 1)
                                        Dim bkExist = If(bkCel.MergeCells, bkCel.FirstCell.Value2, bkCel.Value2)
                                        If bkExist IsNot Nothing AndAlso bkExist = toCell.Value2 Then
                                            rwNdx = r
                                        End If
                                    Catch ex As Exception
                                        Exit For
                                    End Try
                                Next r

                                If clrNdx > 0 OrElse rwNdx > 0 Then
                                    'something was found, do the updates
                                    'do the replace
                                    Try
                                        ' The merge starts rwNdx rows up and clrNdx columns left
                                        ' of the target; e.g. clrNdx=2, rwNdx=0 merges a 1 by 3
                                        ' block ending at the target. A failed merge only beeps.
                                        toCell.Cells(1 - rwNdx, 1 - clrNdx).Resize(1 + rwNdx, 1 + clrNdx).Merge()
                                    Catch ex As Exception
                                        Beep()
                                    End Try
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
                Return True
            Catch ex As Exception
            End Try

        End Function

        ''' <summary>
        ''' Returns True when the target's comment was replaced or cleared and False when nothing
        ''' changed or an error occurred.
        ''' </summary>
        Public Function UpdateComment(fmCell As Excel.Range, toCell As Excel.Range) As Boolean
            Try

                If fmCell.Comment Is Nothing Then
                    If toCell.Comment Is Nothing Then 'nothing to update
                        ' A source without a comment clears the target's comment only if
                        ' UpdateEmptyCells is set; otherwise the function falls through with the
                        ' default False.
                        Return False
                    ElseIf My.Settings.UpdateEmptyCells Then 'some update was needed
                        toCell.ClearComments()
                        Return True
                    End If
                Else
                    ' The comment goes through the clipboard with a comments-only paste, and
                    ' CutCopyMode is reset so the copy selection does not remain active.
                    fmCell.Copy()
                    toCell.PasteSpecial(Excel.XlPasteType.xlPasteComments)
                    fmCell.Application.CutCopyMode = False
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' update format(s): copy->paste formats->Explicit release to cell object
        ''' Clipboard.Clear has been added AFTER Excel has gone wild with disappearing cell controls, when sheets in certain color had random controls disappear even after setting dimensions to 0 prior to updating, then enclosing in with-endwith, nothing
        ''' only actually popping the message in VS prior and after
        ''' Connection to:New method of Excel.Range.PasteSpecial stops responding when paste formats at some cases., KB# 157924
        ''' could be a problem with a certain version of Win10 SP3, apparently having fixed itself sometime after (works flawlessly now)
        ''' still, adding in a slight delay didn't help either
        ''' did not want to revert paste formats into cell by cell format cloning, rolled back/discarded - ended up fixing the problem by clearing clipboard and releasing all handles
        ''' </summary>
        ''' <param name="fmCell"></param>
        ''' <param name="toCell"></param>
        ''' <returns></returns>
        Public Function UpdateFormat(fmCell As Excel.Range, toCell As Excel.Range) As Boolean
            ' No exception handling here, so clipboard or paste errors reach the caller; both
            ' cells are released at the end and must not be used again.
            fmCell.Copy()
            toCell.PasteSpecial(Excel.XlPasteType.xlPasteFormats)
            System.Windows.Clipboard.Clear()

            System.Runtime.InteropServices.Marshal.ReleaseComObject(fmCell)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(toCell)

            Return True

        End Function

        ''' <summary>
        ''' Merges content through MergeFormula_Content, releases both cells and returns True on
        ''' success; a failure falls through to the default False. The Boolean parameter is not
        ''' read; the signature matches UpdateFormula's.
        ''' </summary>
        Public Function MergeFormula(fmCell As Excel.Range, toCell As Excel.Range, idTo As SideID, dummy As Boolean) As Boolean

            Try

                Select Case MergeFormula_Content(fmCell, toCell, idTo)
                    Case True 'transfer content successful
                        ExcelExtensions.COMRelease(fmCell)
                        ExcelExtensions.COMRelease(toCell)
                        Return True

                    Case False 'transfer content failed, return false

                End Select
                ExcelExtensions.COMRelease(fmCell)
                ExcelExtensions.COMRelease(toCell)
            Catch ex As Exception
            End Try


        End Function

        Public Function MergeFormula_Content(fmCell As Excel.Range, toCell As Excel.Range, idTo As SideID) As Boolean

            Try
                ' Joins the target's value then the source's with " | ", e.g. "A" and "B" give "A
                ' | B"; a formula in either cell contributes only its current value.
                Dim txPipe = toCell.Value & " | " & fmCell.Value
                ' Text format keeps the joined string from being parsed as a number or date.
                toCell.NumberFormat = "@"
                toCell.Value = txPipe
                Return True

            Catch ex As Exception
            End Try
        End Function

        Public Function MergeFormula_Formats(fmCell As Excel.Range, toCell As Excel.Range, idTo As SideID) As Boolean
        End Function

#End Region

        ''' <summary>
        ''' Bit flags chosen from UpdateOptions in UpdateFormulas_Formats; Medium sets Interior and
        ''' Full sets all three.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)> <Flags()>
        Private Enum UpdFlags As Int32
            Font = 1
            Interior = 2
            Borders = 4
        End Enum


    End Class

End Namespace
