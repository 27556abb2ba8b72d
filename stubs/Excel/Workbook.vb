' Stand-in for Microsoft.Office.Interop.Excel Workbook and Workbooks: a workbook is a ClosedXML
' workbook opened from, and saved to, a real .xlsx file. An .xlam opens as an add-in workbook whose
' only sheet models the add-in's style sheet: one cell per built-in style the report reads, named
' Normal, Hyperlink, Warning_Text, Heading_1..3 (its VBA can't run here; Application.Run stands in
' for its macros). Also Styles, TableStyles (kept in memory), XmlMaps (none can be had) and RecentFiles.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel
Imports Core = Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Class Workbook
        Friend X As XLWorkbook
        Friend ReadOnly App As Application
        Friend ReadOnly SheetList As New List(Of Worksheet)
        Friend ReadOnly WindowList As New List(Of Window)
        Friend ReadOnly ExtraNames As New List(Of Name)
        Friend Closed As Boolean
        Private _tableNumber As Integer
        Private _name As String
        Private _path As String = ""

        Public Event SheetSelectionChange(Sh As Object, Target As Range)
        Public Event WindowActivate(Wn As Window)
        Public Event WindowResize(Wn As Window)

        Friend Sub New(app As Application, x As XLWorkbook, name As String, path As String, isAddin As Boolean)
            Me.App = app
            Me.X = x
            _name = name
            _path = path
            Me.IsAddin = isAddin
            BuiltinDocumentProperties = New Core.DocumentProperties("Title", "Subject", "Author", "Keywords", "Comments", "Template", "Last Author", "Revision Number", "Application Name", "Last Print Date", "Creation Date", "Last Save Time", "Company")
            Styles = New Styles(Me)
            TableStyles = New TableStyles()
            DefaultTableStyle = TableStyles.Item("TableStyleMedium2")
            If x IsNot Nothing Then
                For Each ws In x.Worksheets
                    SheetList.Add(New Worksheet(Me, ws))
                Next
                Dim props = DirectCast(BuiltinDocumentProperties, Core.DocumentProperties)
                props("Author") = x.Properties.Author
                props("Title") = x.Properties.Title
                props("Creation Date") = x.Properties.Created
                If path.Length > 0 Then props("Last Save Time") = File.GetLastWriteTime(FullName)
                WindowList.Add(New Window(Me))
            End If
        End Sub

        ''' <summary>The add-in's first sheet: one cell per built-in style the report reads (names Normal, Hyperlink, Warning_Text, Heading_1..3), each in that style.</summary>
        Friend Sub AddStyleSheet()
            X = New XLWorkbook()
            Dim ws = New Worksheet(Me, X.Worksheets.Add("Styles"))
            SheetList.Add(ws)
            Dim nms = {"Normal", "Hyperlink", "Warning Text", "Heading 1", "Heading 2", "Heading 3"}
            For i = 0 To nms.Length - 1
                X.DefinedNames.Add(nms(i).Replace(" ", "_"), "Styles!$A$" & (i + 1))
                ws.SetStyleName(New Box(i + 1, 1, i + 1, 1), nms(i))
            Next
        End Sub

        Friend Function NextTableNumber() As Integer
            _tableNumber += 1
            Return _tableNumber
        End Function

        Public ReadOnly Property IsAddin As Boolean

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>The name alone while the workbook has never been saved.</summary>
        Public ReadOnly Property FullName As String
            Get
                Return If(_path.Length = 0, _name, IO.Path.Combine(_path, _name))
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return _path
            End Get
        End Property

        Public Property Saved As Boolean = True

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(App, WindowList)
            End Get
        End Property

        ''' <summary>The window of this workbook that counts as current: the application's active one if it is ours.</summary>
        Friend Function CurrentWindow() As Window
            If App.ActiveWindow IsNot Nothing AndAlso App.ActiveWindow.Book Is Me Then Return App.ActiveWindow
            Return WindowList.FirstOrDefault()
        End Function

        Public Function NewWindow() As Window
            If WindowList.Count = 0 Then Throw XL.ComError("NewWindow method of Workbook class failed")
            Dim w = New Window(Me)
            w.ActiveSheetObj = CurrentWindow().ActiveSheetObj
            WindowList.Add(w)
            w.Activate()
            Return w
        End Function

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return CurrentWindow()?.ActiveSheetObj
            End Get
        End Property

        Public ReadOnly Property BuiltinDocumentProperties As Object

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me, Nothing)
            End Get
        End Property

        Public ReadOnly Property Styles As Styles
        Public ReadOnly Property TableStyles As TableStyles
        Public Property DefaultTableStyle As Object

        Public ReadOnly Property XmlMaps As New XmlMaps

        Public ReadOnly Property ProtectWindows As Boolean
            Get
                Return X IsNot Nothing AndAlso X.LockWindows
            End Get
        End Property

        Public Property EnableAutoRecover As Boolean = True
        Public Property KeepChangeHistory As Boolean
        Public Property AutoSaveOn As Boolean
        Public Property DisplayDrawingObjects As XlDisplayDrawingObjects = XlDisplayDrawingObjects.xlDisplayShapes
        Public Property DisplayInkComments As Boolean = True

        Friend Function AddSheet(pos As Integer) As Worksheet
            Dim n = 1
            Do While SheetList.Any(Function(s) s.Name.Equals("Sheet" & n, StringComparison.OrdinalIgnoreCase))
                n += 1
            Loop
            Dim ws = New Worksheet(Me, X.Worksheets.Add("Sheet" & n, pos))
            SheetList.Insert(pos - 1, ws)
            Saved = False
            Return ws
        End Function

        Friend Sub DeleteSheet(ws As Worksheet)
            If SheetList.Where(Function(s) s.Visible = XlSheetVisibility.xlSheetVisible).Count() <= 1 AndAlso ws.Visible = XlSheetVisibility.xlSheetVisible Then
                Throw XL.ComError("Delete method of Worksheet class failed")
            End If
            Dim wasActive = ActiveSheet Is ws
            SheetList.Remove(ws)
            ws.X.Delete()
            For Each w In WindowList
                If w.ActiveSheetObj Is ws Then w.ActiveSheetObj = SheetList.First(Function(s) s.Visible = XlSheetVisibility.xlSheetVisible)
            Next
            Saved = False
        End Sub

        Friend Sub OnSelectionChange(sh As Worksheet, target As Range)
            RaiseEvent SheetSelectionChange(sh, target)
        End Sub

        Friend Sub OnWindowActivate(w As Window)
            RaiseEvent WindowActivate(w)
        End Sub

        Friend Sub OnWindowResize(w As Window)
            RaiseEvent WindowResize(w)
        End Sub

#Region "Save and close"
        Private Sub WriteTo(file As String)
            If X Is Nothing Then Return
            Dim props = DirectCast(BuiltinDocumentProperties, Core.DocumentProperties)
            X.Properties.Author = CStr(If(DirectCast(props("Author"), Core.DocumentProperty).Value, ""))
            X.Properties.Title = CStr(If(DirectCast(props("Title"), Core.DocumentProperty).Value, ""))
            X.Properties.Modified = DateTime.Now
            X.SaveAs(file)
            props("Last Save Time") = DateTime.Now
        End Sub

        ''' <summary>
        ''' FileFormat only decides between .xltx and .xlsx for a name without an extension.
        ''' Password, WriteResPassword, ReadOnlyRecommended, CreateBackup and the remaining options
        ''' are ignored, and WriteTo always saves through ClosedXML. Excel instead writes the
        ''' requested format, such as CSV, and applies the passwords.
        ''' </summary>
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing, Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange, Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing)
            Dim file = IO.Path.GetFullPath(CStr(Filename))
            If IO.Path.GetExtension(file).Length = 0 Then file &= If(Not XL.IsMissing(FileFormat) AndAlso CInt(FileFormat) = XlFileFormat.xlOpenXMLTemplate, ".xltx", ".xlsx")
            Dim other = App.Workbooks.All.FirstOrDefault(Function(w) w IsNot Me AndAlso w.Name.Equals(IO.Path.GetFileName(file), StringComparison.OrdinalIgnoreCase))
            If other IsNot Nothing Then Throw XL.ComError($"You can't save this workbook with the same name as another open workbook.")
            WriteTo(file)
            _name = IO.Path.GetFileName(file)
            _path = IO.Path.GetDirectoryName(file)
            Saved = True
            If Not XL.IsMissing(AddToMru) AndAlso CBool(AddToMru) Then App.RecentFiles.Add(file)
        End Sub

        ''' <summary>Writes a copy, adding .xlsx to a name without an extension as SaveAs does.</summary>
        Public Sub SaveCopyAs(Optional Filename As Object = Nothing)
            Dim file = IO.Path.GetFullPath(CStr(Filename))
            WriteTo(If(IO.Path.GetExtension(file).Length = 0, file & ".xlsx", file))
        End Sub

        Public Sub Save()
            If _path.Length = 0 Then
                SaveAs(IO.Path.Combine(Environment.CurrentDirectory, _name))
            Else
                WriteTo(FullName)
                Saved = True
            End If
        End Sub

        ''' <summary>Raises WorkbookBeforeClose (which may cancel), then saves if asked and closes all windows.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If Closed Then Return
            If App.OnWorkbookBeforeClose(Me) Then Return
            If Not XL.IsMissing(SaveChanges) AndAlso CBool(SaveChanges) AndAlso Not IsAddin Then
                If XL.IsMissing(Filename) Then Save() Else SaveAs(Filename)
            End If
            App.RemoveWorkbook(Me)
        End Sub

        Public Sub Activate()
            CurrentWindow()?.Activate()
        End Sub
#End Region
    End Class

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum

    ''' <summary>Open workbooks (add-ins are reachable by name but not listed or counted, as in Excel).</summary>
    Public Class Workbooks
        Implements IEnumerable
        Private ReadOnly _app As Application
        Friend ReadOnly All As New List(Of Workbook)
        Private _bookNumber As Integer

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Private ReadOnly Property Listed As List(Of Workbook)
            Get
                Return All.Where(Function(w) Not w.IsAddin).ToList()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Listed.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim w = All.FirstOrDefault(Function(e) e.Name.Equals(CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If w IsNot Nothing Then Return w
                Else
                    Dim l = Listed
                    If CInt(Index) >= 1 AndAlso CInt(Index) <= l.Count Then Return l(CInt(Index) - 1)
                End If
                Throw New COMException("Subscript out of range", &H8002000B)
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return _app
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Listed.GetEnumerator()
        End Function

        ''' <summary>Reads the file with ClosedXML; an .xlam/.xla opens as an add-in workbook holding only its style sheet.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing, Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing, Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            Dim file = IO.Path.GetFullPath(Filename)
            Dim same = All.FirstOrDefault(Function(w) w.FullName.Equals(file, StringComparison.OrdinalIgnoreCase))
            If same IsNot Nothing Then Return same
            Dim name = IO.Path.GetFileName(file)
            If All.Any(Function(w) w.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) Then
                Throw XL.ComError($"A document with the name '{name}' is already open. You cannot open two documents with the same name, even if the documents are in different folders.")
            End If
            If Not IO.File.Exists(file) Then Throw XL.ComError($"Sorry, we couldn't find {file}. Is it possible it was moved, renamed or deleted?")
            Dim ext = IO.Path.GetExtension(file).ToLowerInvariant()
            Dim wb As Workbook
            If ext = ".xlam" OrElse ext = ".xla" Then
                wb = New Workbook(_app, Nothing, name, IO.Path.GetDirectoryName(file), True)
                wb.AddStyleSheet()
            Else
                Dim x As XLWorkbook
                Try
                    x = New XLWorkbook(file)
                Catch ex As Exception
                    Throw XL.ComError($"Excel cannot open the file '{name}' because the file format or file extension is not valid. ({ex.Message})")
                End Try
                wb = New Workbook(_app, x, name, IO.Path.GetDirectoryName(file), False)
            End If
            All.Add(wb)
            If Not XL.IsMissing(AddToMru) AndAlso CBool(AddToMru) Then _app.RecentFiles.Add(file)
            _app.Shown(wb)
            Return wb
        End Function

        ''' <summary>A new workbook: blank with one sheet, or made from a template/workbook file (then unsaved, named after it plus a number).</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Dim wb As Workbook
            If TypeOf Template Is String Then
                Dim file = IO.Path.GetFullPath(CStr(Template))
                If Not IO.File.Exists(file) Then Throw XL.ComError($"Sorry, we couldn't find {file}.")
                Dim baseName = IO.Path.GetFileNameWithoutExtension(file)
                Dim n = 1
                Do While All.Any(Function(w) w.Name.Equals(baseName & n, StringComparison.OrdinalIgnoreCase))
                    n += 1
                Loop
                wb = New Workbook(_app, New XLWorkbook(New IO.MemoryStream(IO.File.ReadAllBytes(file))), baseName & n, "", False)
                DirectCast(wb.BuiltinDocumentProperties, Core.DocumentProperties)("Template") = IO.Path.GetFileName(file)
            Else
                Dim x = New XLWorkbook()
                x.Worksheets.Add("Sheet1")
                Do
                    _bookNumber += 1
                Loop While All.Any(Function(w) w.Name.Equals("Book" & _bookNumber, StringComparison.OrdinalIgnoreCase))
                wb = New Workbook(_app, x, "Book" & _bookNumber, "", False)
            End If
            All.Add(wb)
            _app.Shown(wb)
            Return wb
        End Function
    End Class

    ''' <summary>Cell styles by name, kept in memory: a style's settings are put on the cells it is given to.</summary>
    Public Class Styles
        Implements IEnumerable
        Private ReadOnly _list As New List(Of Style)
        Friend Sub New(book As Workbook)
            ' Only these 23 built-in names exist here. Excel also has built-ins such as Accent1 to
            ' Accent6 with their tinted variants, Comma [0] and Currency [0], which this list
            ' lacks.
            For Each n In {"Normal", "Comma", "Currency", "Percent", "Hyperlink", "Followed Hyperlink", "Title", "Heading 1", "Heading 2", "Heading 3", "Heading 4", "Good", "Bad", "Neutral", "Input", "Output", "Calculation", "Check Cell", "Linked Cell", "Note", "Warning Text", "Explanatory Text", "Total"}
                _list.Add(New Style(Me, n))
            Next
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As Style
            Get
                Return XL.Pick(_list, Index, Function(s) s.Name)
            End Get
        End Property
        Friend Sub Remove(s As Style)
            _list.Remove(s)
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Style
        Private ReadOnly _owner As Styles
        Private ReadOnly _fontStore As New Dictionary(Of String, Object)
        Private ReadOnly _interiorStore As New Dictionary(Of String, Object)
        Private ReadOnly _bordersStore As New Dictionary(Of String, Object)
        Friend Sub New(owner As Styles, name As String)
            _owner = owner
            Me.Name = name
            Font = New Font(Nothing, _fontStore)
            Interior = New Interior(Nothing, _interiorStore)
            Borders = New Borders(Nothing, _bordersStore)
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property NameLocal As String
            Get
                Return Name
            End Get
        End Property
        Public ReadOnly Property Font As Font
        Public ReadOnly Property Interior As Interior
        Public ReadOnly Property Borders As Borders
        Public Property VerticalAlignment As Object
        Public Property HorizontalAlignment As Object
        Public Property NumberFormat As Object
        Public Property WrapText As Object
        Public Property IncludeFont As Boolean = True
        Public Property IncludeNumber As Boolean = True
        Public Property IncludeAlignment As Boolean = True
        Public Property IncludeBorder As Boolean = True
        Public Property IncludePatterns As Boolean = True
        Public Property IncludeProtection As Boolean = True
        Public ReadOnly Property BuiltIn As Boolean = True

        Public Sub Delete()
            If Name = "Normal" Then Throw XL.ComError("Delete method of Style class failed")
            _owner.Remove(Me)
        End Sub

        ''' <summary>Puts the settings made on this style onto the range's cells.</summary>
        Friend Sub ApplyTo(rng As Range)
            Dim v As Object = Nothing
            If IncludeFont Then
                Dim f = rng.Font
                If _fontStore.TryGetValue("Name", v) Then f.Name = v
                If _fontStore.TryGetValue("Size", v) Then f.Size = v
                If _fontStore.TryGetValue("Bold", v) Then f.Bold = v
                If _fontStore.TryGetValue("Italic", v) Then f.Italic = v
                If _fontStore.TryGetValue("ThemeColor", v) Then f.ThemeColor = v
                If _fontStore.TryGetValue("Color", v) Then f.Color = v
            End If
            If IncludePatterns Then
                If _interiorStore.TryGetValue("ThemeColor", v) Then rng.Interior.ThemeColor = v
                If _interiorStore.TryGetValue("Color", v) Then rng.Interior.Color = v
            End If
            If IncludeBorder AndAlso _bordersStore.TryGetValue("LineStyle", v) Then rng.Borders.LineStyle = v
            If IncludeAlignment Then
                If VerticalAlignment IsNot Nothing Then rng.VerticalAlignment = VerticalAlignment
                If HorizontalAlignment IsNot Nothing Then rng.HorizontalAlignment = HorizontalAlignment
                If WrapText IsNot Nothing Then rng.WrapText = WrapText
            End If
            If IncludeNumber AndAlso NumberFormat IsNot Nothing Then rng.NumberFormat = NumberFormat
        End Sub
    End Class

    Public Class TableStyles
        Implements IEnumerable
        Private ReadOnly _list As New List(Of TableStyle)
        Friend Sub New()
            For i = 1 To 21 : _list.Add(New TableStyle("TableStyleLight" & i)) : Next
            For i = 1 To 28 : _list.Add(New TableStyle("TableStyleMedium" & i)) : Next
            For i = 1 To 11 : _list.Add(New TableStyle("TableStyleDark" & i)) : Next
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As TableStyle
            Get
                ' An unknown name makes First throw InvalidOperationException, and a number out of
                ' range makes the list throw ArgumentOutOfRangeException. Excel raises a COM error
                ' in both cases.
                If TypeOf Index Is String Then Return _list.First(Function(e) e.Name.Equals(CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _list(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class TableStyle
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property NameLocal As String
            Get
                Return Name
            End Get
        End Property
    End Class

    ''' <summary>The stand-in's workbooks hold no XML maps (ClosedXML has none to offer), so asking for one fails as in Excel.</summary>
    Public Class XmlMaps
        Default Public ReadOnly Property Item(Index As Object) As XmlMap
            Get
                Throw New COMException("Subscript out of range", &H8002000B)
            End Get
        End Property
    End Class

    Public Class XmlMap
        Public Property AdjustColumnWidth As Boolean
        Public Property PreserveNumberFormatting As Boolean
        Public Property PreserveColumnFilter As Boolean
        Public Property ShowImportExportValidationErrors As Boolean
        Public ReadOnly Property WorkbookConnection As New WorkbookConnection
        Public Function Import(Url As String, Optional Overwrite As Object = Nothing) As XlXmlImportResult
            Throw New NotSupportedException("XML map import is not available in the Excel stand-in")
        End Function
    End Class

    Public Class WorkbookConnection
        Public Property Name As String
    End Class

    ''' <summary>Files opened or saved with AddToMru:=True, newest first.</summary>
    Public Class RecentFiles
        Implements IEnumerable
        Private ReadOnly _list As New List(Of RecentFile)
        Friend Sub Add(path As String)
            _list.RemoveAll(Function(r) r.Path.Equals(path, StringComparison.OrdinalIgnoreCase))
            _list.Insert(0, New RecentFile(path))
            If _list.Count > Maximum Then _list.RemoveAt(_list.Count - 1)
        End Sub
        Private Const Maximum = 50
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class RecentFile
        Friend Sub New(path As String)
            Me.Path = path
        End Sub
        Public ReadOnly Property Path As String
    End Class

End Namespace
