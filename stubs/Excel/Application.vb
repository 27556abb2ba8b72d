' Stand-in for Microsoft.Office.Interop.Excel.Application: an in-process Excel with no screen. It
' holds the open workbooks and their windows, the application settings the callers use, the
' application events, Intersect/Union, WorksheetFunction.CountA, FindFormat, answers International as
' an en-US Excel 16.0, and Run stands in for the macros of the Dorveren.11.xlam add-in.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel
Imports Core = Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Public Event WorkbookBeforeClose(Wb As Workbook, ByRef Cancel As Boolean)
        Public Event SheetSelectionChange(Sh As Object, Target As Range)
        Public Event SheetActivate(Sh As Object)

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property Version As String = "16.0"
        ''' <summary>0: the stand-in has no window, so no window call reaches user32.</summary>
        Public ReadOnly Property Hwnd As Integer
        Public ReadOnly Property Ready As Boolean = True
        Public ReadOnly Property CommandBars As New Core.CommandBars
        Public ReadOnly Property LanguageSettings As New Core.LanguageSettings
        Public ReadOnly Property RecentFiles As New RecentFiles
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction
        Public ReadOnly Property FindFormat As New CellFormat
        Public ReadOnly Property ProtectedViewWindows As New List(Of Object)

        Public Property ScreenUpdating As Boolean = True
        Public Property EnableAnimations As Boolean = True
        Public Property DisplayFormulaBar As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property Visible As Boolean
        Public Property UserControl As Boolean
        Public Property WindowState As XlWindowState = XlWindowState.xlNormal
        Public Property Interactive As Boolean = True
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public Property Cursor As XlMousePointer = XlMousePointer.xlDefault
        ''' <summary>
        ''' This is the login name of the Windows account, whereas Excel answers the user name set
        ''' in its Office options.
        ''' </summary>
        Public Property UserName As String = Environment.UserName
        Public ReadOnly Property ActivePrinter As String = "Microsoft Print to PDF on Ne01:"
        Public Property PrintCommunication As Boolean = True
        Public Property StatusBar As Object = False
        Public Property TransitionNavigKeys As Boolean
        Public ReadOnly Property ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1
        Public Property DisplayClipboardWindow As Boolean
        Public Property Caption As String = "Excel"
        Public Property Width As Double = 1280
        Public Property Height As Double = 800
        Public Property Top As Double
        Public Property Left As Double

        Public ReadOnly Property UsableHeight As Double
            Get
                Return Height - 150
            End Get
        End Property

        Public ReadOnly Property UsableWidth As Double
            Get
                Return Width - 20
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        ''' <summary>en-US answers.</summary>
        Public ReadOnly Property International(Optional Index As Object = Nothing) As Object
            Get
                ' A missing Index converts to 0 and matches no case. Any index not listed below
                ' gives Nothing, where Excel answers every XlApplicationInternational setting.
                Select Case CType(CInt(Index), XlApplicationInternational)
                    Case XlApplicationInternational.xlCountryCode, XlApplicationInternational.xlCountrySetting : Return 1
                    Case XlApplicationInternational.xlDecimalSeparator : Return "."
                    Case XlApplicationInternational.xlThousandsSeparator : Return ","
                    Case XlApplicationInternational.xlListSeparator : Return ","
                    Case XlApplicationInternational.xlUpperCaseRowLetter : Return "R"
                    Case XlApplicationInternational.xlUpperCaseColumnLetter : Return "C"
                    Case XlApplicationInternational.xlLowerCaseRowLetter : Return "r"
                    Case XlApplicationInternational.xlLowerCaseColumnLetter : Return "c"
                    Case XlApplicationInternational.xlLeftBracket : Return "["
                    Case XlApplicationInternational.xlRightBracket : Return "]"
                    Case XlApplicationInternational.xlLeftBrace : Return "{"
                    Case XlApplicationInternational.xlRightBrace : Return "}"
                    Case XlApplicationInternational.xlColumnSeparator : Return ","
                    Case XlApplicationInternational.xlRowSeparator : Return ";"
                End Select
                Return Nothing
            End Get
        End Property

#Region "Windows and selection"
        Friend ActiveWindowObj As Window

        Friend Function WindowsList() As List(Of Window)
            Return Workbooks.All.SelectMany(Function(w) w.WindowList).ToList()
        End Function

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(Me, WindowsList())
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveWindowObj
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWindowObj?.ActiveSheetObj
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return ActiveWindowObj?.ActiveCell
            End Get
        End Property

        ''' <summary>A workbook just opened or added gets the active window.</summary>
        Friend Sub Shown(wb As Workbook)
            If wb.WindowList.Count > 0 Then wb.WindowList(0).Activate()
        End Sub

        ''' <summary>Activates the range's sheet, selects the range and raises SheetSelectionChange on the workbook, then the application.</summary>
        Friend Sub SelectRange(rng As Range, cell As Range)
            Dim sh = rng.Sheet
            Dim w = sh.Book.CurrentWindow()
            If w Is Nothing Then Throw XL.ComError("Select method of Range class failed")
            If w.ActiveSheetObj IsNot sh OrElse ActiveWindow IsNot w Then sh.Activate()
            w.SetSelection(rng, cell)
            If EnableEvents Then
                sh.Book.OnSelectionChange(sh, rng)
                RaiseEvent SheetSelectionChange(sh, rng)
            End If
        End Sub

        Friend Sub OnSheetActivate(sh As Worksheet)
            If EnableEvents Then RaiseEvent SheetActivate(sh)
        End Sub

        ''' <summary>True when a handler cancels the close.</summary>
        Friend Function OnWorkbookBeforeClose(wb As Workbook) As Boolean
            Dim cancel = False
            If EnableEvents AndAlso Not wb.IsAddin Then RaiseEvent WorkbookBeforeClose(wb, cancel)
            Return cancel
        End Function

        Friend Sub RemoveWorkbook(wb As Workbook)
            Dim wasActive = ActiveWindowObj IsNot Nothing AndAlso ActiveWindowObj.Book Is wb
            Workbooks.All.Remove(wb)
            wb.WindowList.Clear()
            wb.Closed = True
            wb.X?.Dispose()
            If wasActive Then
                ActiveWindowObj = Nothing
                WindowsList().FirstOrDefault(Function(w) w.Visible)?.Activate()
            End If
        End Sub
#End Region

        Public Function Intersect(Arg1 As Range, Arg2 As Range, ParamArray Args() As Object) As Range
            Dim result As Range = Arg1
            For Each r In New Range() {Arg2}.Concat(Args.OfType(Of Range))
                If result.Sheet IsNot r.Sheet Then Throw XL.ComError("Method 'Intersect' of object '_Application' failed")
                Dim boxes As New List(Of Box)
                For Each a In result.Boxes
                    For Each b In r.Boxes
                        Dim i As Box
                        If a.Intersect(b, i) Then boxes.Add(i)
                    Next
                Next
                If boxes.Count = 0 Then Return Nothing
                result = New Range(result.Sheet, boxes)
            Next
            Return result
        End Function

        Public Function Union(Arg1 As Range, Arg2 As Range, ParamArray Args() As Object) As Range
            Dim all = New Range() {Arg1, Arg2}.Concat(Args.OfType(Of Range)).ToList()
            If all.Any(Function(r) r.Sheet IsNot Arg1.Sheet) Then Throw XL.ComError("Method 'Union' of object '_Application' failed")
            Return New Range(Arg1.Sheet, Coalesce(all.SelectMany(Function(r) r.Boxes).ToList()))
        End Function

        ''' <summary>Drops repeated or covered areas and joins areas that continue each other, as Excel's Union does.</summary>
        Private Shared Function Coalesce(boxes As List(Of Box)) As List(Of Box)
            Dim changed = True
            Do While changed
                changed = False
                For i = 0 To boxes.Count - 1
                    For j = 0 To boxes.Count - 1
                        If i = j Then Continue For
                        Dim a = boxes(i), b = boxes(j)
                        Dim joined As Box?
                        If a.R1 <= b.R1 AndAlso a.R2 >= b.R2 AndAlso a.C1 <= b.C1 AndAlso a.C2 >= b.C2 Then
                            joined = a
                        ElseIf a.C1 = b.C1 AndAlso a.C2 = b.C2 AndAlso b.R1 <= a.R2 + 1 AndAlso a.R1 <= b.R2 + 1 Then
                            joined = New Box(Math.Min(a.R1, b.R1), a.C1, Math.Max(a.R2, b.R2), a.C2)
                        ElseIf a.R1 = b.R1 AndAlso a.R2 = b.R2 AndAlso b.C1 <= a.C2 + 1 AndAlso a.C1 <= b.C2 + 1 Then
                            joined = New Box(a.R1, Math.Min(a.C1, b.C1), a.R2, Math.Max(a.C2, b.C2))
                        End If
                        If joined.HasValue Then
                            boxes(i) = joined.Value
                            boxes.RemoveAt(j)
                            changed = True
                            Exit For
                        End If
                    Next
                    If changed Then Exit For
                Next
            Loop
            Return boxes
        End Function

        Public Sub Calculate()
            For Each wb In Workbooks.All.Where(Function(w) w.X IsNot Nothing)
                wb.X.RecalculateAllFormulas()
            Next
        End Sub

        Public Function InchesToPoints(Inches As Double) As Double
            Return Inches * 72
        End Function

        ''' <summary>XLM macros can't run here.</summary>
        Public Function ExecuteExcel4Macro(String1 As String) As Object
            Throw New NotSupportedException("ExecuteExcel4Macro is not available in the Excel stand-in")
        End Function

        ''' <summary>There is no screen to ask on: answers as if the user cancelled.</summary>
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing, Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing, Optional Type As Object = Nothing) As Object
            Return False
        End Function

        Public ReadOnly Property FileDialog(fileDialogType As Core.MsoFileDialogType) As Core.FileDialog
            Get
                ' The dialog type is ignored, and each read gives a new dialog. In Excel the type
                ' picks the kind of dialog: open, save as, file picker or folder picker.
                Return New Core.FileDialog
            End Get
        End Property

        Friend Clipboard As Range

        Public Property CutCopyMode As Object
            Get
                Return If(Clipboard Is Nothing, CObj(False), 1)
            End Get
            Set(value As Object)
                If TypeOf value Is Boolean AndAlso Not CBool(value) Then Clipboard = Nothing
            End Set
        End Property

        ''' <summary>Closes every workbook without saving.</summary>
        Public Sub Quit()
            ' RemoveWorkbook is called directly, so no WorkbookBeforeClose is raised and no
            ' handler can cancel. Excel raises that event for each open workbook on Quit.
            For Each wb In Workbooks.All.ToList()
                RemoveWorkbook(wb)
            Next
        End Sub

#Region "Find options remembered between calls"
        Friend FindLookIn As XlFindLookIn = XlFindLookIn.xlFormulas
        Friend FindLookAt As XlLookAt = XlLookAt.xlPart
        Friend FindOrder As XlSearchOrder = XlSearchOrder.xlByRows
        Friend FindMatchCase As Boolean
#End Region

#Region "Run: the macros of the Dorveren.11.xlam add-in"
        ''' <summary>
        ''' "Book.xlam!Name": the add-in must be open (as in Excel, else the macro can't be found). Test answers
        ''' True; SetColorsByAddr(sheet, addresses, colour) fills the cells; WriteDiffs(table, details) marks the
        ''' changed characters of each data row's source (5th column) and target (6th column) cell in red bold,
        ''' from details "pos,len pos,len;pos,len ..." (1-based positions, source edits before the ";").
        ''' </summary>
        Public Function Run(Optional Macro As Object = Nothing, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing) As Object
            Dim text = CStr(Macro)
            Dim bang = text.LastIndexOf("!"c)
            Dim bookName = If(bang < 0, "", text.Substring(0, bang).Trim("'"c))
            Dim name = text.Substring(bang + 1)
            Dim notFound = XL.ComError($"Cannot run the macro '{text}'. The macro may not be available in this workbook or all macros may be disabled.")
            ' A macro name without a "Book!" prefix leaves bookName empty and is refused, where
            ' Excel would look for it in the open workbooks. Here only the three add-in macros
            ' below exist, and only while that add-in is open.
            If Not bookName.Equals("Dorveren.11.xlam", StringComparison.OrdinalIgnoreCase) Then Throw notFound
            If Not Workbooks.All.Any(Function(w) w.IsAddin AndAlso w.Name.Equals(bookName, StringComparison.OrdinalIgnoreCase)) Then Throw notFound
            Select Case name.ToLowerInvariant()
                Case "test"
                    Return True
                Case "setcolorsbyaddr"
                    Dim ws = DirectCast(Arg1, Worksheet)
                    Dim addrs = If(TypeOf Arg2 Is String, {CStr(Arg2)}, DirectCast(Arg2, IEnumerable).Cast(Of Object).Select(Function(a) CStr(a)))
                    For Each a In addrs
                        ws.Range(a).Interior.Color = Arg3
                    Next
                    Return True
                Case "writediffs"
                    Dim table = DirectCast(Arg1, Range)
                    Dim details = DirectCast(Arg2, IEnumerable).Cast(Of Object).Select(Function(d) CStr(d)).ToList()
                    For i = 0 To details.Count - 1
                        Dim sides = details(i).Split(";"c)
                        For s = 0 To Math.Min(1, sides.Length - 1)
                            MarkChars(table.Sheet.X.Cell(table.Row + 1 + i, table.Column + 4 + s), sides(s))
                        Next
                    Next
                    table.Sheet.Book.Saved = False
                    Return True
            End Select
            Throw notFound
        End Function

        Private Shared Sub MarkChars(cell As IXLCell, edits As String)
            If String.IsNullOrWhiteSpace(edits) OrElse cell.DataType <> XLDataType.Text Then Return
            Dim rich = cell.GetRichText()
            Dim len = cell.GetText().Length
            For Each e In edits.Trim().Split(" "c)
                Dim pl = e.Split(","c)
                If pl.Length <> 2 Then Continue For
                Dim p = CInt(pl(0)) - 1, l = CInt(pl(1))
                If p < 0 OrElse l <= 0 OrElse p >= len Then Continue For
                rich.Substring(p, Math.Min(l, len - p)).SetFontColor(XLColor.Red).SetBold()
            Next
        End Sub
#End Region
    End Class

    Public Class WorksheetFunction
        ''' <summary>The number of non-empty cells (formulas count, even when they give "") and non-empty values.</summary>
        Public Function CountA(Arg1 As Object, ParamArray Args() As Object) As Double
            Dim n = 0.0
            For Each a In New Object() {Arg1}.Concat(Args)
                If TypeOf a Is Range Then
                    Dim r = DirectCast(a, Range)
                    For Each b In r.Boxes
                        n += r.Sheet.X.Range(b.R1, b.C1, b.R2, b.C2).CellsUsed(XLCellsUsedOptions.Contents).Count()
                    Next
                ElseIf Not XL.IsMissing(a) Then
                    n += 1
                End If
            Next
            Return n
        End Function
    End Class

    ''' <summary>The format Find looks for when SearchFormat is True (merged cells, horizontal alignment).</summary>
    Public Class CellFormat
        Private _merge As Object
        Private _halign As Object
        Public Sub Clear()
            _merge = Nothing
            _halign = Nothing
        End Sub
        Public Property MergeCells As Object
            Get
                Return _merge
            End Get
            Set(value As Object)
                _merge = value
            End Set
        End Property
        Public Property HorizontalAlignment As Object
            Get
                Return _halign
            End Get
            Set(value As Object)
                _halign = value
            End Set
        End Property
        Friend ReadOnly Property HasCriteria As Boolean
            Get
                Return _merge IsNot Nothing OrElse _halign IsNot Nothing
            End Get
        End Property
        Friend Function Matches(c As IXLCell) As Boolean
            If _merge IsNot Nothing AndAlso c.IsMerged() <> CBool(_merge) Then Return False
            If _halign IsNot Nothing AndAlso Format.FromH(c.Style.Alignment.Horizontal) <> CInt(_halign) Then Return False
            Return True
        End Function
    End Class

End Namespace
