' Stand-in for Microsoft.Office.Interop.Excel Worksheet and Sheets, with the sheet-level parts the
' callers use: Names/Name, ListObjects (tables kept in memory over cell ranges), Sort (really reorders
' the rows), Outline, PageSetup and Tab (written to the ClosedXML sheet where it has a place for them).
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel
Imports CX = ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Class Worksheet
        Friend ReadOnly X As IXLWorksheet
        Friend ReadOnly Book As Workbook
        Private ReadOnly _styleNames As New List(Of Tuple(Of Box, String))

        Friend Sub New(book As Workbook, ws As IXLWorksheet)
            Me.Book = book
            X = ws
            ListObjects = New ListObjects(Me)
            Sort = New Sort(Me)
            Outline = New Outline(Me)
            PageSetup = New PageSetup(Me)
            Tab = New Tab(Me)
        End Sub

        Private ReadOnly _live As New List(Of WeakReference(Of Range))
        Private _pruneAt As Integer = 4096

        ''' <summary>Keeps the sheet's ranges so that inserted and deleted cells move them, as in Excel.</summary>
        Friend Sub Track(r As Range)
            If _live.Count >= _pruneAt Then
                _live.RemoveAll(Function(w) Not w.TryGetTarget(Nothing))
                _pruneAt = Math.Max(4096, _live.Count * 2)
            End If
            _live.Add(New WeakReference(Of Range)(r))
        End Sub

        ''' <summary>Moves every live range of the sheet for the cells of b inserted or deleted (rows when rows, else columns).</summary>
        Friend Sub Shift(b As Box, rows As Boolean, del As Boolean)
            For Each w In _live
                Dim r As Range = Nothing
                If w.TryGetTarget(r) Then
                    For i = 0 To r.Boxes.Count - 1
                        r.Boxes(i) = r.Boxes(i).Shifted(b, rows, del)
                    Next
                End If
            Next
        End Sub

        ''' <summary>The box of all used cells (values, formats, comments, merges), or Nothing on an empty sheet.</summary>
        Friend Function UsedBox() As Box?
            Dim r = X.RangeUsed(XLCellsUsedOptions.All)
            If r Is Nothing Then Return Nothing
            Dim a = r.RangeAddress
            Return New Box(a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)
        End Function

        Friend Function StyleNameAt(r As Integer, c As Integer) As String
            For i = _styleNames.Count - 1 To 0 Step -1
                If _styleNames(i).Item1.Contains(r, c) Then Return _styleNames(i).Item2
            Next
            Return "Normal"
        End Function

        Friend Sub SetStyleName(b As Box, name As String)
            _styleNames.Add(Tuple.Create(b, name))
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return Book
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Book.Application
            End Get
        End Property

        Public Property Name As String
            Get
                Return X.Name
            End Get
            Set(value As String)
                X.Name = value
                Book.Saved = False
            End Set
        End Property

        ''' <summary>Position among the workbook's sheets, 1-based.</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return Book.SheetList.IndexOf(Me) + 1
            End Get
        End Property

        Public Property Visible As XlSheetVisibility
            Get
                Select Case X.Visibility
                    Case XLWorksheetVisibility.Hidden : Return XlSheetVisibility.xlSheetHidden
                    Case XLWorksheetVisibility.VeryHidden : Return XlSheetVisibility.xlSheetVeryHidden
                    Case Else : Return XlSheetVisibility.xlSheetVisible
                End Select
            End Get
            Set(value As XlSheetVisibility)
                If value <> XlSheetVisibility.xlSheetVisible AndAlso Book.SheetList.Where(Function(s) s.Visible = XlSheetVisibility.xlSheetVisible AndAlso s IsNot Me).Count() = 0 Then
                    Throw XL.ComError("Unable to set the Visible property of the Worksheet class")
                End If
                Select Case value
                    Case XlSheetVisibility.xlSheetHidden : X.Visibility = XLWorksheetVisibility.Hidden
                    Case XlSheetVisibility.xlSheetVeryHidden : X.Visibility = XLWorksheetVisibility.VeryHidden
                    Case Else : X.Visibility = XLWorksheetVisibility.Visible
                End Select
                Book.Saved = False
            End Set
        End Property

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return X.IsProtected
            End Get
        End Property

        ''' <summary>Removes the sheet protection; a wrong password fails as in Excel.</summary>
        Public Sub Unprotect(Optional password As Object = Nothing)
            Try
                X.Unprotect(If(password Is Nothing, "", CStr(password)))
            Catch ex As ArgumentException
                Throw New COMException("The password you supplied is not correct.", &H800A03EC)
            End Try
        End Sub

        ''' <summary>The code name Excel gives a sheet of a workbook without VBA: Sheet and its position when first seen.</summary>
        Public ReadOnly Property CodeName As String
            Get
                If _codeName Is Nothing Then _codeName = "Sheet" & X.Position
                Return _codeName
            End Get
        End Property
        Private _codeName As String

        ''' <summary>
        ''' This and ProtectScenarios are always False here, even when ProtectContents is True. In
        ''' Excel, Protect with its default arguments also protects drawing objects and scenarios,
        ''' so both would read True.
        ''' </summary>
        Public ReadOnly Property ProtectDrawingObjects As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ProtectScenarios As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ProtectionMode As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Makes this the active sheet of its workbook's window and that window active; raises SheetActivate.</summary>
        Public Sub Activate()
            If Visible <> XlSheetVisibility.xlSheetVisible Then Throw XL.ComError("Activate method of Worksheet class failed")
            Dim w = Book.CurrentWindow()
            If w Is Nothing Then Return
            Dim changed = w.ActiveSheetObj IsNot Me
            w.ActiveSheetObj = Me
            If Book.Application.ActiveWindow IsNot w Then w.Activate()
            If changed Then Book.Application.OnSheetActivate(Me)
        End Sub

        ''' <summary>
        ''' Replace is ignored and this sheet is just activated. In Excel, Replace:=False adds the
        ''' sheet to the group of selected sheets.
        ''' </summary>
        Public Sub [Select](Optional Replace As Object = Nothing)
            Activate()
        End Sub

        Public ReadOnly Property UsedRange As Range
            Get
                Dim u = UsedBox()
                Return New Range(Me, If(u.HasValue, u.Value, New Box(1, 1, 1, 1)))
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, New Box(1, 1, XL.MaxRow, XL.MaxCol))
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, New Box(1, 1, XL.MaxRow, XL.MaxCol), RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, New Box(1, 1, XL.MaxRow, XL.MaxCol), RangeKind.Columns)
            End Get
        End Property

        ''' <summary>An address (A1, ranges, whole rows/columns, or a defined name), or the box spanning two ranges or addresses.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = Resolve(Cell1)
                If XL.IsMissing(Cell2) Then Return a
                Dim b = Resolve(Cell2)
                Dim all = a.Boxes.Concat(b.Boxes).ToList()
                Return New Range(Me, New Box(all.Min(Function(e) e.R1), all.Min(Function(e) e.C1), all.Max(Function(e) e.R2), all.Max(Function(e) e.C2)))
            End Get
        End Property

        Private Function Resolve(cell As Object) As Range
            If TypeOf cell Is Range Then Return DirectCast(cell, Range)
            Dim text = CStr(cell)
            Dim sheetName As String = Nothing
            Dim boxes = XL.ParseRef(text, sheetName)
            If boxes IsNot Nothing Then
                ' An address that names another sheet resolves to that sheet here. Excel's
                ' Worksheet.Range fails with error 1004 when the address names a sheet other than
                ' the one it is called on.
                Dim target = If(sheetName Is Nothing, Me, Book.SheetList.FirstOrDefault(Function(s) s.Name.Equals(sheetName, StringComparison.OrdinalIgnoreCase)))
                If target Is Nothing Then Throw XL.ComError("Method 'Range' of object '_Worksheet' failed")
                Return New Range(target, boxes)
            End If
            Dim n = Names.Find(text)
            If n Is Nothing Then n = Book.Names.Find(text)
            Dim rr = n?.RefersToRangeOrNothing()
            If rr Is Nothing Then Throw XL.ComError("Method 'Range' of object '_Worksheet' failed")
            Return rr
        End Function

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Book, Me)
            End Get
        End Property

        Public ReadOnly Property Comments As Comments
            Get
                Return New Comments(Me)
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(Me)
            End Get
        End Property

        Public ReadOnly Property ListObjects As ListObjects
        Public ReadOnly Property Sort As Sort
        Public ReadOnly Property Outline As Outline
        Public ReadOnly Property PageSetup As PageSetup
        Public ReadOnly Property Tab As Tab

        Public Property AutoFilterMode As Boolean
            Get
                Return X.AutoFilter IsNot Nothing AndAlso X.AutoFilter.IsEnabled
            End Get
            Set(value As Boolean)
                If Not value AndAlso X.AutoFilter IsNot Nothing Then X.AutoFilter.Clear()
            End Set
        End Property

        ''' <summary>True while rows of the used range are hidden by a filter.</summary>
        Public ReadOnly Property FilterMode As Boolean
            Get
                ' Any hidden used row counts while an AutoFilter is on, including a row hidden by
                ' hand. Excel's FilterMode reports only whether filter criteria are hiding rows.
                Return AutoFilterMode AndAlso X.RowsUsed().Any(Function(r) r.IsHidden)
            End Get
        End Property

        Public Property StandardWidth As Double
            Get
                Return X.ColumnWidth
            End Get
            Set(value As Double)
                X.ColumnWidth = value
                Book.Saved = False
            End Set
        End Property

        Public Property DisplayPageBreaks As Boolean

        Public Sub Delete()
            Book.DeleteSheet(Me)
        End Sub

        Public Sub Calculate()
            X.RecalculateAllFormulas()
        End Sub
    End Class

    ''' <summary>A workbook's sheets (Worksheets) or a window's selected sheets.</summary>
    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly _book As Workbook
        Private ReadOnly _only As Worksheet
        Friend Sub New(book As Workbook, Optional only As Worksheet = Nothing)
            _book = book : _only = only
        End Sub

        Private ReadOnly Property List As List(Of Worksheet)
            Get
                If _only IsNot Nothing Then Return New List(Of Worksheet) From {_only}
                Return _book.SheetList
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return XL.Pick(List, Index, Function(s) s.Name)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>A new sheet before the active one (or before/after the given sheet), made active.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Count and Type are ignored, so exactly one worksheet is added. Excel adds Count
            ' sheets of the given Type.
            Dim pos As Integer
            If TypeOf After Is Worksheet Then
                pos = DirectCast(After, Worksheet).Index + 1
            ElseIf TypeOf Before Is Worksheet Then
                pos = DirectCast(Before, Worksheet).Index
            Else
                Dim act = TryCast(_book.ActiveSheet, Worksheet)
                pos = If(act Is Nothing, _book.SheetList.Count + 1, act.Index)
            End If
            Dim ws = _book.AddSheet(pos)
            ws.Activate()
            Return ws
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function

        Public Sub [Select](Optional Replace As Object = Nothing)
            ' Only the first sheet is activated. Excel selects every sheet of the collection as a
            ' group.
            If List.Count > 0 Then List(0).Activate()
        End Sub
    End Class

    ''' <summary>Defined names of a workbook (all) or of one sheet, kept in the ClosedXML workbook; a name ClosedXML can't hold is kept in memory.</summary>
    Public Class Names
        Implements IEnumerable
        Private ReadOnly _book As Workbook
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(book As Workbook, sheet As Worksheet)
            _book = book : _sheet = sheet
        End Sub

        Private Function All() As List(Of Name)
            Dim list As New List(Of Name)
            If _sheet Is Nothing Then
                If _book.X Is Nothing Then Return list
                list.AddRange(_book.X.DefinedNames.Select(Function(d) New Name(_book, d, Nothing)))
                For Each s In _book.SheetList
                    list.AddRange(s.X.DefinedNames.Select(Function(d) New Name(_book, d, s)))
                Next
                list.AddRange(_book.ExtraNames)
            Else
                list.AddRange(_sheet.X.DefinedNames.Select(Function(d) New Name(_book, d, _sheet)))
            End If
            Return list
        End Function

        Friend Function Find(text As String) As Name
            Return All().FirstOrDefault(Function(n) n.NameLocal.Equals(text, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object, Optional IndexLocal As Object = Nothing, Optional RefersTo As Object = Nothing) As Name
            Get
                Dim key = If(XL.IsMissing(Index), IndexLocal, Index)
                If TypeOf key Is String Then
                    Dim n = Find(CStr(key))
                    If n IsNot Nothing Then Return n
                ElseIf Not XL.IsMissing(key) Then
                    Dim l = All()
                    If CInt(key) >= 1 AndAlso CInt(key) <= l.Count Then Return l(CInt(key) - 1)
                End If
                Throw XL.ComError("Application-defined or object-defined error")
            End Get
        End Property

        Public Function Add(Optional Name As Object = Nothing, Optional RefersTo As Object = Nothing, Optional Visible As Object = Nothing, Optional MacroType As Object = Nothing, Optional ShortcutKey As Object = Nothing, Optional Category As Object = Nothing, Optional NameLocal As Object = Nothing, Optional RefersToLocal As Object = Nothing, Optional CategoryLocal As Object = Nothing, Optional RefersToR1C1 As Object = Nothing, Optional RefersToR1C1Local As Object = Nothing) As Name
            Dim nm = CStr(If(XL.IsMissing(Name), NameLocal, Name))
            Dim target As Object = RefersTo
            If XL.IsMissing(target) Then target = RefersToLocal
            If XL.IsMissing(target) AndAlso Not XL.IsMissing(RefersToR1C1) Then target = XL.R1C1ToA1(CStr(RefersToR1C1))
            If XL.IsMissing(target) AndAlso Not XL.IsMissing(RefersToR1C1Local) Then target = XL.R1C1ToA1(CStr(RefersToR1C1Local))
            Dim existing = Find(nm)
            existing?.Delete()
            Dim names = If(_sheet Is Nothing, _book.X.DefinedNames, _sheet.X.DefinedNames)
            _book.Saved = False
            If TypeOf target Is Range Then
                Dim r = DirectCast(target, Range)
                target = "=" & QuoteSheet(r.Sheet.Name) & "!" & r.Address(True, True)
            End If
            Dim refers = CStr(target)
            ' As in Excel, a sheet-less reference in a workbook name's formula means the active sheet.
            If _sheet Is Nothing AndAlso TypeOf _book.ActiveSheet Is Worksheet Then refers = QualifyRefs(refers, DirectCast(_book.ActiveSheet, Worksheet).Name)
            Try
                Dim d = names.Add(nm, refers.TrimStart("="c))
                If Not XL.IsMissing(Visible) Then d.Visible = CBool(Visible)
                Return New Name(_book, d, _sheet)
            Catch ex As Exception
                ' No error reaches the caller here. A name that ClosedXML rejects is kept only in
                ' ExtraNames, which WriteTo never puts in the file, while Excel raises error 1004
                ' for an invalid name.
                Dim n = New Name(_book, nm, refers)
                _book.ExtraNames.Add(n)
                Return n
            End Try
        End Function

        ''' <summary>Puts sheet! before each A1 reference without a sheet, outside string literals.</summary>
        Private Shared Function QualifyRefs(formula As String, sheet As String) As String
            Dim parts = formula.Split(""""c)
            For i = 0 To parts.Length - 1 Step 2
                parts(i) = Text.RegularExpressions.Regex.Replace(parts(i), "(?<![A-Za-z0-9_!'\].$])(\$?[A-Z]{1,3}\$?[0-9]+(:\$?[A-Z]{1,3}\$?[0-9]+)?)(?![A-Za-z0-9_(!])", QuoteSheet(sheet).Replace("$", "$$") & "!$1")
            Next
            Return String.Join("""", parts)
        End Function

        Friend Shared Function QuoteSheet(name As String) As String
            Return If(name.All(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "_"c), name, "'" & name.Replace("'", "''") & "'")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class Name
        Private ReadOnly _book As Workbook
        Private ReadOnly _d As IXLDefinedName
        Private ReadOnly _sheet As Worksheet
        Private ReadOnly _name As String
        Private _refersTo As String

        Friend Sub New(book As Workbook, d As IXLDefinedName, sheet As Worksheet)
            _book = book : _d = d : _sheet = sheet
        End Sub

        Friend Sub New(book As Workbook, name As String, refersTo As String)
            _book = book : _name = name : _refersTo = refersTo
        End Sub

        Public ReadOnly Property Name As String
            Get
                If _d Is Nothing Then Return _name
                Return If(_sheet Is Nothing, _d.Name, Names.QuoteSheet(_sheet.Name) & "!" & _d.Name)
            End Get
        End Property

        Public ReadOnly Property NameLocal As String
            Get
                Return If(_d Is Nothing, _name, _d.Name)
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return _d Is Nothing OrElse _d.Visible
            End Get
            Set(value As Boolean)
                If _d IsNot Nothing Then _d.Visible = value
            End Set
        End Property

        Public Property RefersTo As Object
            Get
                Return If(_d Is Nothing, _refersTo, "=" & _d.RefersTo)
            End Get
            Set(value As Object)
                If _d Is Nothing Then _refersTo = CStr(value) Else _d.RefersTo = CStr(value).TrimStart("="c)
                _book.Saved = False
            End Set
        End Property

        Public Property RefersToR1C1 As Object
            Get
                Return RefersTo
            End Get
            Set(value As Object)
                RefersTo = XL.R1C1ToA1(CStr(value))
            End Set
        End Property

        Public ReadOnly Property RefersToRange As Range
            Get
                Dim r = RefersToRangeOrNothing()
                If r Is Nothing Then Throw XL.ComError("Application-defined or object-defined error")
                Return r
            End Get
        End Property

        Friend Function RefersToRangeOrNothing() As Range
            Dim text = CStr(RefersTo).TrimStart("="c)
            Dim sheetName As String = Nothing
            Dim boxes = XL.ParseRef(text, sheetName)
            If boxes Is Nothing Then Return Nothing
            Dim ws = If(sheetName Is Nothing, _sheet, _book.SheetList.FirstOrDefault(Function(s) s.Name.Equals(sheetName, StringComparison.OrdinalIgnoreCase)))
            If ws Is Nothing Then Return Nothing
            Return New Range(ws, boxes)
        End Function

        Public Sub Delete()
            If _d Is Nothing Then
                _book.ExtraNames.RemoveAll(Function(n) n.NameLocal = _name)
            ElseIf _sheet Is Nothing Then
                _book.X.DefinedNames.Delete(_d.Name)
            Else
                _sheet.X.DefinedNames.Delete(_d.Name)
            End If
            _book.Saved = False
        End Sub
    End Class

    ''' <summary>Tables over cell ranges, kept in memory by the stand-in (they are not written to the file).</summary>
    Public Class ListObjects
        Implements IEnumerable
        Private ReadOnly _sheet As Worksheet
        Friend ReadOnly List As New List(Of ListObject)
        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
        End Sub

        Public Function AddEx(Optional SourceType As XlListObjectSourceType = XlListObjectSourceType.xlSrcRange, Optional Source As Object = Nothing, Optional LinkSource As Object = Nothing, Optional XlListObjectHasHeaders As XlYesNoGuess = XlYesNoGuess.xlGuess, Optional Destination As Object = Nothing, Optional TableStyleName As Object = Nothing) As ListObject
            If SourceType <> XlListObjectSourceType.xlSrcRange OrElse Not TypeOf Source Is Range Then Throw New NotSupportedException("Only range tables are supported")
            ' XlListObjectHasHeaders, Destination and TableStyleName are ignored. The source's
            ' first row is always the header row, whereas Excel with xlNo inserts a header row
            ' above the data, and no table style is applied.
            Dim b = DirectCast(Source, Range).First
            If List.Any(Function(l)
                            Dim i As Box
                            Return l.Box.Intersect(b, i)
                        End Function) Then Throw XL.ComError("A table cannot overlap another table.")
            Dim lo = New ListObject(_sheet, b, $"Table{_sheet.Book.NextTableNumber()}")
            List.Add(lo)
            Return lo
        End Function

        Public Function Add(Optional SourceType As XlListObjectSourceType = XlListObjectSourceType.xlSrcRange, Optional Source As Object = Nothing, Optional LinkSource As Object = Nothing, Optional XlListObjectHasHeaders As XlYesNoGuess = XlYesNoGuess.xlGuess, Optional Destination As Object = Nothing) As ListObject
            Return AddEx(SourceType, Source, LinkSource, XlListObjectHasHeaders, Destination)
        End Function

        Friend Function At(r As Integer, c As Integer) As ListObject
            Return List.FirstOrDefault(Function(l) l.Box.Contains(r, c))
        End Function

        ''' <summary>Tables whose cells were all deleted go away.</summary>
        Friend Sub Forget(deleted As Range)
            List.RemoveAll(Function(l) deleted.Boxes.Any(Function(b) b.Contains(l.Box.R1, l.Box.C1) AndAlso b.Contains(l.Box.R2, l.Box.C2)))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As ListObject
            Get
                Return XL.Pick(List, Index, Function(l) l.Name)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class ListObject
        Friend ReadOnly Sheet As Worksheet
        Friend Box As Box

        Friend Sub New(sheet As Worksheet, b As Box, name As String)
            Me.Sheet = sheet : Box = b : Me.Name = name
        End Sub

        Public Property Name As String
        Public Property ShowAutoFilter As Boolean = True
        Public Property TableStyle As Object

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Sheet, Box)
            End Get
        End Property

        ''' <summary>Nothing when the table has only its header row.</summary>
        Public ReadOnly Property DataBodyRange As Range
            Get
                If Box.Rows < 2 Then Return Nothing
                Return New Range(Sheet, New Box(Box.R1 + 1, Box.C1, Box.R2, Box.C2))
            End Get
        End Property

        Public Sub Resize(Range As Range)
            ' Any range is accepted here. Excel requires the header row to stay in the same row
            ' and the new range to overlap the table.
            Box = Range.First
        End Sub

        Public ReadOnly Property AutoFilter As New AutoFilter(Me)

        Public ReadOnly Property ListColumns As New ListColumns(Me)

        Public ReadOnly Property ListRows As New ListRows(Me)

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        Public Sub Delete()
            Range.Clear()
            Sheet.ListObjects.List.Remove(Me)
        End Sub
    End Class

    Public Class AutoFilter
        Private ReadOnly _lo As ListObject
        Friend Sub New(lo As ListObject)
            _lo = lo
        End Sub
        Public Sub ShowAllData()
            For r = _lo.Box.R1 + 1 To _lo.Box.R2
                _lo.Sheet.X.Row(r).Unhide()
            Next
        End Sub
    End Class

    Public Class ListColumns
        Implements IEnumerable
        Private ReadOnly _lo As ListObject
        Friend Sub New(lo As ListObject)
            _lo = lo
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _lo.Box.Cols
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As ListColumn
            Get
                If TypeOf Index Is String Then
                    For c = 1 To Count
                        If String.Equals(XL.ReadFormula(_lo.Sheet.X.Cell(_lo.Box.R1, _lo.Box.C1 + c - 1), False), CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return New ListColumn(_lo, c)
                    Next
                    Throw New COMException("Subscript out of range", &H8002000B)
                End If
                Return New ListColumn(_lo, CInt(Index))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(i) New ListColumn(_lo, i)).GetEnumerator()
        End Function
    End Class

    Public Class ListColumn
        Private ReadOnly _lo As ListObject
        Private ReadOnly _i As Integer
        Friend Sub New(lo As ListObject, i As Integer)
            If i < 1 OrElse i > lo.Box.Cols Then Throw New COMException("Subscript out of range", &H8002000B)
            _lo = lo : _i = i
        End Sub
        Public ReadOnly Property Index As Integer
            Get
                Return _i
            End Get
        End Property
        Public ReadOnly Property Range As Range
            Get
                Dim c = _lo.Box.C1 + _i - 1
                Return New Range(_lo.Sheet, New Box(_lo.Box.R1, c, _lo.Box.R2, c))
            End Get
        End Property
        Public ReadOnly Property DataBodyRange As Range
            Get
                If _lo.Box.Rows < 2 Then Return Nothing
                Dim c = _lo.Box.C1 + _i - 1
                Return New Range(_lo.Sheet, New Box(_lo.Box.R1 + 1, c, _lo.Box.R2, c))
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return XL.ReadFormula(_lo.Sheet.X.Cell(_lo.Box.R1, _lo.Box.C1 + _i - 1), False)
            End Get
        End Property
        ''' <summary>Removes the column's cells, shifting the table's cells on its right to the left.</summary>
        Public Sub Delete()
            Dim b = _lo.Box
            If b.Cols = 1 Then Throw XL.ComError("Delete method of ListColumn class failed")
            Dim c = b.C1 + _i - 1
            _lo.Sheet.X.Range(b.R1, c, b.R2, c).Delete(XLShiftDeletedCells.ShiftCellsLeft)
            _lo.Box = New Box(b.R1, b.C1, b.R2, b.C2 - 1)
            _lo.Sheet.Book.Saved = False
        End Sub
    End Class

    Public Class ListRows
        Implements IEnumerable
        Private ReadOnly _lo As ListObject
        Friend Sub New(lo As ListObject)
            _lo = lo
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _lo.Box.Rows - 1
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As ListRow
            Get
                Return New ListRow(_lo, CInt(Index))
            End Get
        End Property
        ''' <summary>Inserts a data row at Position (1-based, default: at the end), shifting the table's cells below down.</summary>
        Public Function Add(Optional Position As Object = Nothing, Optional AlwaysInsert As Object = Nothing) As ListRow
            ' AlwaysInsert is ignored, and the cells below the new row always shift down. In
            ' Excel, AlwaysInsert False (its default) uses an empty row just below the table
            ' instead of shifting.
            Dim b = _lo.Box
            Dim pos = If(XL.IsMissing(Position), Count + 1, CInt(Position))
            Dim r = b.R1 + pos
            _lo.Sheet.X.Range(r, b.C1, r, b.C2).InsertRowsAbove(1)
            _lo.Box = New Box(b.R1, b.C1, b.R2 + 1, b.C2)
            _lo.Sheet.Book.Saved = False
            Return New ListRow(_lo, pos)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(i) New ListRow(_lo, i)).GetEnumerator()
        End Function
    End Class

    Public Class ListRow
        Private ReadOnly _lo As ListObject
        Private ReadOnly _i As Integer
        Friend Sub New(lo As ListObject, i As Integer)
            If i < 1 OrElse i > lo.Box.Rows - 1 Then Throw New COMException("Subscript out of range", &H8002000B)
            _lo = lo : _i = i
        End Sub
        Public ReadOnly Property Index As Integer
            Get
                Return _i
            End Get
        End Property
        Public ReadOnly Property Range As Range
            Get
                Dim r = _lo.Box.R1 + _i
                Return New Range(_lo.Sheet, New Box(r, _lo.Box.C1, r, _lo.Box.C2))
            End Get
        End Property
        Public Sub Delete()
            Dim b = _lo.Box, r = b.R1 + _i
            _lo.Sheet.X.Range(r, b.C1, r, b.C2).Delete(XLShiftDeletedCells.ShiftCellsUp)
            _lo.Box = New Box(b.R1, b.C1, b.R2 - 1, b.C2)
            _lo.Sheet.Book.Saved = False
        End Sub
    End Class

    ''' <summary>Sorts the rows of SetRange by the key columns (ClosedXML sort), header row kept in place.</summary>
    Public Class Sort
        Private ReadOnly _sheet As Worksheet
        Private _range As Range
        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
            SortFields = New SortFields()
        End Sub
        Public ReadOnly Property SortFields As SortFields
        Public Sub SetRange(Rng As Range)
            _range = Rng
        End Sub
        Public ReadOnly Property Rng As Range
            Get
                Return _range
            End Get
        End Property
        Public Property Header As XlYesNoGuess = XlYesNoGuess.xlNo
        Public Property MatchCase As Boolean
        Public Property Orientation As XlSortOrientation = XlSortOrientation.xlSortColumns
        Public Property SortMethod As XlSortMethod = XlSortMethod.xlPinYin
        Public Sub Apply()
            If _range Is Nothing OrElse SortFields.List.Count = 0 Then Throw XL.ComError("Apply method of Sort class failed")
            Dim b = _range.First
            ' Only xlYes skips a header row, so xlGuess is treated like xlNo here. Excel guesses
            ' whether the first row is a header.
            If Header = XlYesNoGuess.xlYes Then b = New Box(b.R1 + 1, b.C1, b.R2, b.C2)
            If b.R2 < b.R1 Then Return
            ' Orientation and SortMethod are ignored, so rows are always reordered by key columns.
            ' Excel with xlSortRows reorders columns by key rows.
            Dim xr = _sheet.X.Range(b.R1, b.C1, b.R2, b.C2)
            xr.SortColumns.Clear()
            For Each f In SortFields.List
                xr.SortColumns.Add(f.Key.Column - b.C1 + 1, If(f.Order = XlSortOrder.xlDescending, CX.XLSortOrder.Descending, CX.XLSortOrder.Ascending), True, MatchCase)
            Next
            xr.Sort()
            _sheet.Book.Saved = False
        End Sub
    End Class

    Public Class SortFields
        Friend ReadOnly List As New List(Of SortField)
        Public Sub Clear()
            List.Clear()
        End Sub
        Public Function Add(Key As Range, Optional SortOn As Object = Nothing, Optional Order As Object = Nothing, Optional CustomOrder As Object = Nothing, Optional DataOption As Object = Nothing) As SortField
            ' SortOn, CustomOrder and DataOption are dropped, so a custom list order or sorting by
            ' colour is not honoured as it is in Excel.
            Dim f = New SortField With {.Key = Key, .Order = If(XL.IsMissing(Order), XlSortOrder.xlAscending, CType(Order, XlSortOrder))}
            List.Add(f)
            Return f
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
    End Class

    Public Class SortField
        Public Property Key As Range
        Public Property Order As XlSortOrder
    End Class

    Public Class Outline
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public Property AutomaticStyles As Boolean
        Public Property SummaryRow As XlSummaryRow
            Get
                Return If(_sheet.X.Outline.SummaryVLocation = XLOutlineSummaryVLocation.Top, XlSummaryRow.xlSummaryAbove, XlSummaryRow.xlSummaryBelow)
            End Get
            Set(value As XlSummaryRow)
                _sheet.X.Outline.SummaryVLocation = If(value = XlSummaryRow.xlSummaryAbove, XLOutlineSummaryVLocation.Top, XLOutlineSummaryVLocation.Bottom)
            End Set
        End Property
        Public Property SummaryColumn As XlSummaryColumn
            Get
                Return If(_sheet.X.Outline.SummaryHLocation = XLOutlineSummaryHLocation.Left, XlSummaryColumn.xlSummaryOnLeft, XlSummaryColumn.xlSummaryOnRight)
            End Get
            Set(value As XlSummaryColumn)
                _sheet.X.Outline.SummaryHLocation = If(value = XlSummaryColumn.xlSummaryOnLeft, XLOutlineSummaryHLocation.Left, XLOutlineSummaryHLocation.Right)
            End Set
        End Property
        ''' <summary>Collapses the outline to the given levels (0 or missing leaves that direction as it is).</summary>
        Public Function ShowLevels(Optional RowLevels As Object = Nothing, Optional ColumnLevels As Object = Nothing) As Object
            If Not XL.IsMissing(RowLevels) AndAlso CInt(RowLevels) > 0 Then _sheet.X.CollapseRows(CInt(RowLevels))
            If Not XL.IsMissing(ColumnLevels) AndAlso CInt(ColumnLevels) > 0 Then _sheet.X.CollapseColumns(CInt(ColumnLevels))
            Return True
        End Function
    End Class

    Public Class Tab
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public Property Color As Object
            Get
                Return XL.FromXL(_sheet.X.TabColor, _sheet.Book.X, 0)
            End Get
            Set(value As Object)
                _sheet.X.SetTabColor(XL.ToXL(value))
            End Set
        End Property
    End Class

    ''' <summary>Print settings; margins are points here and inches in the file.</summary>
    Public Class PageSetup
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
        End Sub
        Private ReadOnly Property P As IXLPageSetup
            Get
                Return _sheet.X.PageSetup
            End Get
        End Property
        Public Property LeftMargin As Double
            Get
                Return P.Margins.Left * 72
            End Get
            Set(value As Double)
                P.Margins.Left = value / 72
            End Set
        End Property
        Public Property RightMargin As Double
            Get
                Return P.Margins.Right * 72
            End Get
            Set(value As Double)
                P.Margins.Right = value / 72
            End Set
        End Property
        Public Property TopMargin As Double
            Get
                Return P.Margins.Top * 72
            End Get
            Set(value As Double)
                P.Margins.Top = value / 72
            End Set
        End Property
        Public Property BottomMargin As Double
            Get
                Return P.Margins.Bottom * 72
            End Get
            Set(value As Double)
                P.Margins.Bottom = value / 72
            End Set
        End Property
        Public Property HeaderMargin As Double
            Get
                Return P.Margins.Header * 72
            End Get
            Set(value As Double)
                P.Margins.Header = value / 72
            End Set
        End Property
        Public Property FooterMargin As Double
            Get
                Return P.Margins.Footer * 72
            End Get
            Set(value As Double)
                P.Margins.Footer = value / 72
            End Set
        End Property
        Public Property PrintHeadings As Boolean
            Get
                Return P.ShowRowAndColumnHeadings
            End Get
            Set(value As Boolean)
                P.ShowRowAndColumnHeadings = value
            End Set
        End Property
        Public Property PrintGridlines As Boolean
            Get
                Return P.ShowGridlines
            End Get
            Set(value As Boolean)
                P.ShowGridlines = value
            End Set
        End Property
        ''' <summary>
        ''' PrintComments, PrintErrors, the header and footer texts, the odd/even and first-page
        ''' switches, and the EvenPage and FirstPage texts live only on this object. They never
        ''' reach the ClosedXML sheet, so unlike Excel they are not saved in the file.
        ''' </summary>
        Public Property PrintComments As XlPrintLocation = XlPrintLocation.xlPrintNoComments
        Public Property PrintErrors As XlPrintErrors = XlPrintErrors.xlPrintErrorsDisplayed
        Public Property CenterHorizontally As Boolean
            Get
                Return P.CenterHorizontally
            End Get
            Set(value As Boolean)
                P.CenterHorizontally = value
            End Set
        End Property
        Public Property CenterVertically As Boolean
            Get
                Return P.CenterVertically
            End Get
            Set(value As Boolean)
                P.CenterVertically = value
            End Set
        End Property
        Public Property FirstPageNumber As Integer
            Get
                Return If(P.FirstPageNumber, CInt(Constants.xlAutomatic))
            End Get
            Set(value As Integer)
                P.FirstPageNumber = If(value = Constants.xlAutomatic, CType(Nothing, Integer?), value)
            End Set
        End Property
        Public Property Orientation As XlPageOrientation
            Get
                Return If(P.PageOrientation = CX.XLPageOrientation.Landscape, XlPageOrientation.xlLandscape, XlPageOrientation.xlPortrait)
            End Get
            Set(value As XlPageOrientation)
                P.PageOrientation = If(value = XlPageOrientation.xlLandscape, CX.XLPageOrientation.Landscape, CX.XLPageOrientation.Portrait)
            End Set
        End Property
        Public Property Order As XlOrder
            Get
                Return If(P.PageOrder = XLPageOrderValues.OverThenDown, XlOrder.xlOverThenDown, XlOrder.xlDownThenOver)
            End Get
            Set(value As XlOrder)
                P.PageOrder = If(value = XlOrder.xlOverThenDown, XLPageOrderValues.OverThenDown, XLPageOrderValues.DownThenOver)
            End Set
        End Property
        ''' <summary>A percentage, or False for fit-to-pages.</summary>
        Public Property Zoom As Object
            Get
                Return P.Scale
            End Get
            Set(value As Object)
                ' Assigning False changes nothing here, and the getter always returns the scale
                ' number, never False. In Excel, False switches to fitting by FitToPagesWide and
                ' FitToPagesTall.
                If TypeOf value Is Boolean Then Return
                P.Scale = CInt(value)
            End Set
        End Property
        Public Property ScaleWithDocHeaderFooter As Boolean
            Get
                Return P.ScaleHFWithDocument
            End Get
            Set(value As Boolean)
                P.ScaleHFWithDocument = value
            End Set
        End Property
        Public Property AlignMarginsHeaderFooter As Boolean
            Get
                Return P.AlignHFWithMargins
            End Get
            Set(value As Boolean)
                P.AlignHFWithMargins = value
            End Set
        End Property
        Public Property OddAndEvenPagesHeaderFooter As Boolean
        Public Property DifferentFirstPageHeaderFooter As Boolean
        Public Property LeftHeader As String = ""
        Public Property CenterHeader As String = ""
        Public Property RightHeader As String = ""
        Public Property LeftFooter As String = ""
        Public Property CenterFooter As String = ""
        Public Property RightFooter As String = ""
        Public ReadOnly Property EvenPage As New Page
        Public ReadOnly Property FirstPage As New Page
    End Class

    Public Class Page
        Public ReadOnly Property LeftHeader As New HeaderFooter
        Public ReadOnly Property CenterHeader As New HeaderFooter
        Public ReadOnly Property RightHeader As New HeaderFooter
        Public ReadOnly Property LeftFooter As New HeaderFooter
        Public ReadOnly Property CenterFooter As New HeaderFooter
        Public ReadOnly Property RightFooter As New HeaderFooter
    End Class

    Public Class HeaderFooter
        Public Property Text As String = ""
    End Class

End Namespace
