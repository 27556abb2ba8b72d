' Stand-in for Microsoft.Office.Interop.Excel Windows, Window, Panes and Pane. There is no screen:
' a window keeps its state (active sheet, selection, size, zoom, split/freeze, scroll position) and
' raises the workbook's WindowActivate/WindowResize events when its own calls change it.
Namespace Microsoft.Office.Interop.Excel

    Public Class Windows
        Implements IEnumerable
        Private ReadOnly _app As Application
        Private ReadOnly _list As List(Of Window)
        Friend Sub New(app As Application, list As List(Of Window))
            _app = app : _list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Window
            Get
                Return XL.Pick(_list, Index, Function(w) w.Caption)
            End Get
        End Property

        ''' <summary>Lays the visible, non-minimized windows out over the usable area.</summary>
        Public Function Arrange(Optional ArrangeStyle As XlArrangeStyle = XlArrangeStyle.xlArrangeStyleTiled, Optional ActiveWorkbook As Object = Nothing, Optional SyncHorizontal As Object = Nothing, Optional SyncVertical As Object = Nothing) As Object
            ' ActiveWorkbook, SyncHorizontal and SyncVertical are ignored here, so every visible,
            ' non-minimized window in this collection is laid out. In Excel, ActiveWorkbook = True
            ' limits the layout to the active workbook's windows, and the Sync flags link their
            ' scrolling.
            Dim ws = _list.Where(Function(w) w.Visible AndAlso w.WindowState <> XlWindowState.xlMinimized).ToList()
            Dim n = ws.Count
            If n = 0 Then Return True
            Dim aw = _app.UsableWidth, ah = _app.UsableHeight
            For i = 0 To n - 1
                Dim wnd = ws(i)
                wnd.WindowState = XlWindowState.xlNormal
                Select Case ArrangeStyle
                    Case XlArrangeStyle.xlArrangeStyleVertical
                        wnd.Left = i * aw / n : wnd.Top = 0 : wnd.Width = aw / n : wnd.Height = ah
                    Case XlArrangeStyle.xlArrangeStyleHorizontal
                        wnd.Left = 0 : wnd.Top = i * ah / n : wnd.Width = aw : wnd.Height = ah / n
                    Case XlArrangeStyle.xlArrangeStyleCascade
                        wnd.Left = i * 20 : wnd.Top = i * 20 : wnd.Width = aw * 0.75 : wnd.Height = ah * 0.75
                    Case Else
                        Dim cols = CInt(Math.Ceiling(Math.Sqrt(n))), rows = CInt(Math.Ceiling(n / cols))
                        wnd.Left = (i Mod cols) * aw / cols : wnd.Top = (i \ cols) * ah / rows : wnd.Width = aw / cols : wnd.Height = ah / rows
                End Select
            Next
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Window
        Friend ReadOnly Book As Workbook
        Friend ActiveSheetObj As Worksheet
        Private ReadOnly _selection As New Dictionary(Of Worksheet, Range)
        Private ReadOnly _activeCell As New Dictionary(Of Worksheet, Range)
        Private _caption As Object
        Private _state As XlWindowState = XlWindowState.xlNormal
        Private ReadOnly _panes As New List(Of Pane)

        Friend Sub New(book As Workbook)
            Me.Book = book
            ActiveSheetObj = book.SheetList.FirstOrDefault(Function(s) s.Visible = XlSheetVisibility.xlSheetVisible)
            _panes.Add(New Pane(Me))
        End Sub

        ''' <summary>0, as the application's Hwnd: no window.</summary>
        Public ReadOnly Property hWnd As Integer

        Public ReadOnly Property Application As Application
            Get
                Return Book.App
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Book
            End Get
        End Property

        ''' <summary>1-based position among the workbook's windows.</summary>
        Public ReadOnly Property WindowNumber As Integer
            Get
                Return Book.WindowList.IndexOf(Me) + 1
            End Get
        End Property

        Public Property Visible As Boolean = True

        ''' <summary>The workbook name (with ":n" when it has several windows) unless set; False puts the default back.</summary>
        Public Property Caption As Object
            Get
                If _caption IsNot Nothing Then Return _caption
                Return If(Book.WindowList.Count > 1, Book.Name & ":" & WindowNumber, Book.Name)
            End Get
            Set(value As Object)
                _caption = If(TypeOf value Is Boolean AndAlso Not CBool(value), Nothing, value)
            End Set
        End Property

        Public Function Activate() As Object
            Dim app = Book.App
            If app.ActiveWindow IsNot Me Then
                app.ActiveWindowObj = Me
                If app.EnableEvents Then Book.OnWindowActivate(Me)
            End If
            Return True
        End Function

        ''' <summary>Closing a workbook's last window closes the workbook.</summary>
        Public Function Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing) As Boolean
            If Book.WindowList.Count <= 1 Then
                Book.Close(SaveChanges, Filename, RouteWorkbook)
                Return Book.Closed
            End If
            Book.WindowList.Remove(Me)
            If Book.App.ActiveWindow Is Me Then Book.App.ActiveWindowObj = Nothing : Book.WindowList(0).Activate()
            Return True
        End Function

        Public Property WindowState As XlWindowState
            Get
                Return _state
            End Get
            Set(value As XlWindowState)
                If value = _state Then Return
                _state = value
                If Book.App.EnableEvents Then Book.OnWindowResize(Me)
            End Set
        End Property

        Public Property Top As Double
        Public Property Left As Double
        Public Property Width As Double = 800
        Public Property Height As Double = 500

        Public ReadOnly Property UsableWidth As Double
            Get
                Return Width - 20
            End Get
        End Property

        Public ReadOnly Property UsableHeight As Double
            Get
                Return Height - 60
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveSheetObj
            End Get
        End Property

        Public ReadOnly Property SelectedSheets As Sheets
            Get
                Return New Sheets(Book, ActiveSheetObj)
            End Get
        End Property

        Public ReadOnly Property Selection As Range
            Get
                If ActiveSheetObj Is Nothing Then Return Nothing
                Dim r As Range = Nothing
                If Not _selection.TryGetValue(ActiveSheetObj, r) Then r = New Range(ActiveSheetObj, New Box(1, 1, 1, 1))
                Return r
            End Get
        End Property

        Friend Property ActiveCellRange As Range
            Get
                If ActiveSheetObj Is Nothing Then Return Nothing
                Dim r As Range = Nothing
                If Not _activeCell.TryGetValue(ActiveSheetObj, r) Then r = New Range(ActiveSheetObj, New Box(1, 1, 1, 1))
                Return r
            End Get
            Set(value As Range)
                _activeCell(value.Sheet) = value
            End Set
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return ActiveCellRange
            End Get
        End Property

        Friend Sub SetSelection(rng As Range, cell As Range)
            _selection(rng.Sheet) = rng
            _activeCell(rng.Sheet) = cell
            ' Scroll the cell into view, as selecting does.
            Dim p = Panes(Panes.Count)
            If cell.Row < p.ScrollRow OrElse cell.Row >= p.ScrollRow + p.VisibleRows Then p.ScrollRow = cell.Row
            If cell.Column < p.ScrollColumn OrElse cell.Column >= p.ScrollColumn + p.VisibleColumns Then p.ScrollColumn = cell.Column
        End Sub

        Public Property Zoom As Object = 100
        Public Property DisplayFormulas As Boolean
        Public Property DisplayGridlines As Boolean = True
        Public Property DisplayHeadings As Boolean = True

        Private _freeze As Boolean
        Private _splitRow, _splitCol As Integer

        Public Property FreezePanes As Boolean
            Get
                Return _freeze
            End Get
            Set(value As Boolean)
                If value AndAlso _splitRow = 0 AndAlso _splitCol = 0 Then
                    Dim c = ActiveCell
                    If c IsNot Nothing Then
                        _splitRow = c.Row - Panes(1).ScrollRow
                        _splitCol = c.Column - Panes(1).ScrollColumn
                    End If
                End If
                _freeze = value
                LayPanes()
            End Set
        End Property

        Public Property SplitRow As Integer
            Get
                Return _splitRow
            End Get
            Set(value As Integer)
                _splitRow = Math.Max(0, value)
                LayPanes()
            End Set
        End Property

        Public Property SplitColumn As Integer
            Get
                Return _splitCol
            End Get
            Set(value As Integer)
                _splitCol = Math.Max(0, value)
                LayPanes()
            End Set
        End Property

        ''' <summary>False removes any split (and freeze).</summary>
        Public Property Split As Boolean
            Get
                Return _splitRow > 0 OrElse _splitCol > 0
            End Get
            Set(value As Boolean)
                If Not value Then
                    _splitRow = 0 : _splitCol = 0 : _freeze = False
                    LayPanes()
                End If
            End Set
        End Property

        ''' <summary>1, 2 or 4 panes; the last one scrolls.</summary>
        Private Sub LayPanes()
            Dim n = If(_splitRow > 0 AndAlso _splitCol > 0, 4, If(_splitRow > 0 OrElse _splitCol > 0, 2, 1))
            Do While _panes.Count < n
                _panes.Add(New Pane(Me))
            Loop
            Do While _panes.Count > n
                _panes.RemoveAt(_panes.Count - 1)
            Loop
            Dim first = _panes(0)
            For i = 1 To n - 1
                Dim p = _panes(i)
                Dim below = (n = 4 AndAlso i >= 2) OrElse (n = 2 AndAlso _splitRow > 0)
                Dim right = (n = 4 AndAlso (i = 1 OrElse i = 3)) OrElse (n = 2 AndAlso _splitCol > 0)
                p.ScrollRow = If(below, first.ScrollRow + _splitRow, first.ScrollRow)
                p.ScrollColumn = If(right, first.ScrollColumn + _splitCol, first.ScrollColumn)
            Next
        End Sub

        Public ReadOnly Property Panes As Panes
            Get
                Return New Panes(_panes)
            End Get
        End Property

        Public Property ScrollRow As Integer
            Get
                Return _panes(_panes.Count - 1).ScrollRow
            End Get
            Set(value As Integer)
                _panes(_panes.Count - 1).ScrollRow = value
            End Set
        End Property

        Public Property ScrollColumn As Integer
            Get
                Return _panes(_panes.Count - 1).ScrollColumn
            End Get
            Set(value As Integer)
                _panes(_panes.Count - 1).ScrollColumn = value
            End Set
        End Property

        Public ReadOnly Property VisibleRange As Range
            Get
                Return _panes(_panes.Count - 1).VisibleRange
            End Get
        End Property

        Public Function ScrollWorkbookTabs(Optional Sheets As Object = Nothing, Optional Position As Object = Nothing) As Object
            ' Ignores both arguments and changes nothing. In Excel this scrolls the workbook's
            ' sheet tabs.
            Return True
        End Function
    End Class

    Public Class Panes
        Implements IEnumerable
        Private ReadOnly _list As List(Of Pane)
        Friend Sub New(list As List(Of Pane))
            _list = list
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As Pane
            Get
                Return _list(Index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class Pane
        Private ReadOnly _wnd As Window
        Friend Sub New(wnd As Window)
            _wnd = wnd
        End Sub
        Public ReadOnly Property Index As Integer
            Get
                Return _wnd.Panes.Cast(Of Pane).ToList().IndexOf(Me) + 1
            End Get
        End Property
        Private _row As Integer = 1, _col As Integer = 1
        Public Property ScrollRow As Integer
            Get
                Return _row
            End Get
            Set(value As Integer)
                _row = Math.Min(Math.Max(1, value), XL.MaxRow)
            End Set
        End Property
        Public Property ScrollColumn As Integer
            Get
                Return _col
            End Get
            Set(value As Integer)
                _col = Math.Min(Math.Max(1, value), XL.MaxCol)
            End Set
        End Property
        ''' <summary>Rows of 15 points and columns of 48 points at 100% zoom fill the window.</summary>
        Friend ReadOnly Property VisibleRows As Integer
            Get
                ' Every row and column counts as the same fixed size here, whatever heights and
                ' widths the sheet has. In Excel, the visible rows and columns depend on the
                ' sheet's real sizes.
                Return Math.Max(1, CInt(_wnd.UsableHeight / (15 * CDbl(_wnd.Zoom) / 100)))
            End Get
        End Property
        Friend ReadOnly Property VisibleColumns As Integer
            Get
                Return Math.Max(1, CInt(_wnd.UsableWidth / (48 * CDbl(_wnd.Zoom) / 100)))
            End Get
        End Property
        Public ReadOnly Property VisibleRange As Range
            Get
                Dim ws = _wnd.ActiveSheetObj
                Return New Range(ws, New Box(_row, _col, Math.Min(XL.MaxRow, _row + VisibleRows - 1), Math.Min(XL.MaxCol, _col + VisibleColumns - 1)))
            End Get
        End Property
        Public Function Activate() As Boolean
            ' Only the window is activated and no active pane is recorded. In Excel, this call
            ' makes this pane the active one in its window.
            _wnd.Activate()
            Return True
        End Function
    End Class

End Namespace
