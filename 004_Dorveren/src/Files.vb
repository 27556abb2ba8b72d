' Manages a pair of Excel workbooks, a source and a target side, each wrapped in a FileSide that
' opens its workbook and picks a window when its Name is set or when Workbook or Window is first
' read. Setting Name clears the project's pairs, unloads the old objects, loads the new ones and
' then raises change notifications on both the side and the parent. When both sides hold the same
' workbook (mono), the source uses window 1 and the target uses window 2. If that second window is
' missing, it is created with a copy of each sheet's view settings. In SDI mode each side reports
' minimize and restore transitions, and the parent mirrors them onto the other side, using a flag
' that stops the resulting events from echoing back.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Dorveren.My
Imports Dorveren.NativeMethods
Imports Ex = Microsoft.Office.Interop.Excel

<ComVisible(False)>
Public Class Files
    Inherits ObservableBase

    ''' <summary>
    ''' Owning project; FileSide reads its Pairs, AllowClose, PreventArrange and IsDisposed members.
    ''' </summary>
    Friend ReadOnly Project As Project

    ''' <summary>
    ''' Only in SDI mode does it subscribe to both sides' window-state events; _Sides is already
    ''' filled by its field initializer when this body runs.
    ''' </summary>
    Public Sub New(project As Project)
        Me.Project = project
        If xl IsNot Nothing AndAlso xl.IsSDI Then
            AddHandler _Sides(0).WindowStateChange, AddressOf OnWindowStateChange
            AddHandler _Sides(1).WindowStateChange, AddressOf OnWindowStateChange
        End If
    End Sub

    ''' <summary>
    ''' True while this class is itself changing a window state, so the WindowResize events that
    ''' change causes are not mirrored again.
    ''' </summary>
    Private _stateChanging As Boolean
    ''' <summary>
    ''' Mirrors a minimize or restore of one side onto the other side, found as 1 - side. Example:
    ''' side = tgt (1) is minimized, so _Sides(0) is minimized if it is not already, and
    ''' sy.RaiseWindowStateChange(True) is called only when a change was made.
    ''' </summary>
    Private Sub OnWindowStateChange(side As SideID, IsMinimized As Boolean)

        ' Ignored while UI.IsProcessing or while a mirror is already in progress, which breaks the
        ' loop of each side reacting to the other.
        If UI.IsProcessing OrElse _stateChanging Then Exit Sub

        Try
            _stateChanging = True
            If IsMinimized Then
                ' With no window on the other side, the null-conditional gives Nothing, the
                ' comparison is not True, and nothing happens.
                If _Sides(1 - side).Window?.WindowState <> Ex.XlWindowState.xlMinimized Then
                    _Sides(1 - side).Window.WindowState = Ex.XlWindowState.xlMinimized
                    sy.RaiseWindowStateChange(True)
                End If
                Exit Sub
            End If
            If _Sides(1 - side).Window?.WindowState = Ex.XlWindowState.xlMinimized Then
                _Sides(1 - side).Window.WindowState = Ex.XlWindowState.xlNormal
                sy.RaiseWindowStateChange(False)
            End If
        Catch ex As Exception
        Finally
            ' Reset in Finally so a failed COM call cannot leave mirroring blocked.
            _stateChanging = False
        End Try

    End Sub

    ''' <summary>
    ''' Applies one state to both windows, target first and then source. _stateChanging is set
    ''' before each change so OnWindowStateChange drops the resize events it triggers. Does nothing
    ''' while a mirror is already running.
    ''' </summary>
    Public Sub StateChange(IsMinimized As Boolean)

        If _stateChanging Then Exit Sub

        Try
            For Each side As SideID In {SideID.tgt, SideID.src}
                With _Sides(side)
                    If .Window IsNot Nothing Then
                        ' Only windows not yet in the wanted state are touched; a side without a
                        ' window is skipped.
                        If IsMinimized AndAlso .Window.WindowState <> Ex.XlWindowState.xlMinimized Then
                            _stateChanging = True
                            .Window.WindowState = Ex.XlWindowState.xlMinimized
                        ElseIf Not IsMinimized AndAlso .Window.WindowState = Ex.XlWindowState.xlMinimized Then
                            _stateChanging = True
                            .Window.WindowState = Ex.XlWindowState.xlNormal
                        End If
                    End If
                End With
            Next
        Catch ex As Exception
        Finally
            _stateChanging = False
            ' After a restore, focus goes back to UI even when a state change threw.
            If Not IsMinimized Then UI.Focus()
        End Try

    End Sub

    ''' <summary>
    ''' Index 0 is the source and 1 the target; File, Source, Target, Oppo and the 1 - side
    ''' arithmetic all rely on this order.
    ''' </summary>
    Private ReadOnly _Sides() As FileSide = {New FileSide(Me, SideID.src), _
                                             New FileSide(Me, SideID.tgt)}
    ''' <summary>
    ''' Default indexer; any SideID other than src and tgt, such as both, throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property File(id As SideID) As FileSide
        Get
            Select Case id
                Case SideID.src, SideID.tgt : Return _Sides(id)
                Case Else : Throw New ArgumentOutOfRangeException
            End Select
        End Get
    End Property


    Public ReadOnly Property Source As FileSide
        Get
            Return _Sides(0)
        End Get
    End Property

    Public ReadOnly Property Target As FileSide
        Get
            Return _Sides(1)
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            ' And does not short-circuit, so IsValid runs on both sides, and with it the lazy
            ' Workbook and Window loads of each side.
            Return Source.IsValid And Target.IsValid
        End Get
    End Property

    ''' <summary>
    ''' True when at least one side has a name, a workbook and a window.
    ''' </summary>
    Friend ReadOnly Property IsValidOR As Boolean
        Get
            Return Source.IsValid Or Target.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Asked of the source only; either side gives the same answer, since the check compares both
    ''' sides' workbooks.
    ''' </summary>
    Public ReadOnly Property IsMono As Boolean
        Get
            Return _Sides(0).IsMono
        End Get
    End Property


    ''' <summary>
    ''' Serialization hooks written as FileName0 and FileName1. Setting them goes through Name, so
    ''' deserializing a project opens the workbooks. Hidden from the editor and the property grid.
    ''' </summary>
    <XmlElement("FileName0"), EditorBrowsable(EditorBrowsableState.Never)>
    <ComponentModel.Browsable(False)>
    Public Property XMLFileName0 As String
        Get
            Return _Sides(0).Name
        End Get
        Set(value As String)
            _Sides(0).Name = value
        End Set
    End Property
    <XmlElement("FileName1"), EditorBrowsable(EditorBrowsableState.Never)>
    <ComponentModel.Browsable(False)>
    Public Property XMLFileName1 As String
        Get
            Return _Sides(1).Name
        End Get
        Set(value As String)
            _Sides(1).Name = value
        End Set
    End Property

    Friend Sub ResetSheetLists()
        _Sides(0).ResetSheetList()
        _Sides(1).ResetSheetList()
    End Sub

    ''' <summary>
    ''' The target is unloaded first. In a mono setup it holds window 2, which is then closed. When
    ''' the source unloads, the target's workbook is already Nothing, so window 1 is left alone.
    ''' </summary>
    Friend Sub UnloadObjects()
        _Sides(1).UnloadObjects()
        _Sides(0).UnloadObjects()
    End Sub

    ''' <summary>
    ''' Objects are unloaded before the names are cleared, so the Name setters find nothing left to
    ''' unload; setting Nothing still counts as a change, so the pairs are cleared and the
    ''' notifications are raised.
    ''' </summary>
    Public Sub Clear()
        UnloadObjects()
        _Sides(1).Name = Nothing
        _Sides(0).Name = Nothing
    End Sub

    Friend _interop As Interop.Files
    ''' <summary>
    ''' Creates the interop wrapper on first call and returns the same instance afterwards.
    ''' </summary>
    Friend Function ToInterop() As Dorveren.Interop.Files
        If _interop Is Nothing Then
            _interop = New Interop.Files(Me)
        End If
        Return _interop
    End Function

    <ComVisible(False)>
    Public Class FileSide
        Inherits ObservableBase

        ''' <summary>
        ''' Raised by _wkb_WindowResize only on a transition into or out of the minimized state;
        ''' Files listens to it in SDI mode.
        ''' </summary>
        Friend Event WindowStateChange(side As SideID, IsMinimized As Boolean)

        ''' <summary>
        ''' Error text from the last workbook load, or "OneDriveSwap" when the loaded name differed
        ''' while UI.IsOpen; cleared on unload and at the start of each load.
        ''' </summary>
        Friend errMessage As String = Nothing

        Private ReadOnly side As SideID
        Private ReadOnly files As Files

        Public Sub New(files As Files, id As SideID)
            Me.files = files
            Me.side = id
        End Sub

        ''' <summary>
        ''' Reading this may load the workbook and the window, since Workbook and Window load
        ''' lazily.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                If _isLoading Then Return False
                If Name Is Nothing Then Return False
                If Workbook Is Nothing Then Return False
                If Window Is Nothing Then Return False
                Return True
            End Get
        End Property

        Private _isLoading As Boolean
        Private _name As String
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If files.Project Is Nothing Then Exit Property
                ' Names compare case-insensitively, and Nothing on either side always counts as a
                ' change. Example: going from "Book.xlsx" to "BOOK.XLSX" is not a change, and the
                ' setter returns at once.
                Dim bChanged As Boolean = _name Is Nothing OrElse value Is Nothing OrElse Not _name.Equals(value, StringComparison.OrdinalIgnoreCase)
                If Not bChanged Then Exit Property

                ' Notifications stay off through unload and reload; LoadObjects turns them back on
                ' and raises them together.
                PropertyChangedSuppressed = True

                ' Pairs built for the old workbook no longer apply once the file changes.
                If files.Project.Pairs.Count > 0 Then files.Project.Pairs.Clear(False)

                UnloadObjects()

                ' Blank or whitespace-only names are stored as Nothing, so nothing is loaded.
                If String.IsNullOrWhiteSpace(value) Then
                    _name = Nothing
                Else
                    _name = value
                End If

                LoadObjects()
            End Set
        End Property

#Region " Sheet List "
        ''' <summary>
        ''' Cached SheetSide wrappers for the current workbook's worksheets; Nothing means the list
        ''' is rebuilt on the next read.
        ''' </summary>
        Private _wksList As List(Of SheetSide)
        Friend Sub ResetSheetList()
            If _wksList IsNot Nothing AndAlso _wksList.Count > 0 Then _wksList.Clear()
            _wksList = Nothing
        End Sub
        ''' <summary>
        ''' With no usable workbook or a disposed project, the cache is dropped and a fresh empty
        ''' list is returned, so callers never get Nothing. Otherwise the list is built once from
        ''' the Worksheets collection and reused until ResetSheetList.
        ''' </summary>
        Protected Friend ReadOnly Property SheetList As List(Of SheetSide)
            Get
                If _wkb.IsNada OrElse files.Project.IsDisposed Then
                    _wksList = Nothing
                    Return New List(Of SheetSide)
                End If

                If _wksList Is Nothing Then
                    _wksList = (From wks In _wkb.Worksheets.Cast(Of Ex.Worksheet)
                               Select New SheetSide(files.Project, side, wks)).ToList
                End If

                Return _wksList
            End Get
        End Property
#End Region

#Region " Workbook "
        ''' <summary>
        ''' WithEvents, so the handlers below follow whichever workbook is currently assigned; in a
        ''' mono setup both sides hold the same workbook and both receive its events.
        ''' </summary>
        Private WithEvents _wkb As Ex.Workbook

        ''' <summary>
        ''' Loads on first read when a name is set; still returns Nothing if the load failed or was
        ''' skipped.
        ''' </summary>
        Public ReadOnly Property Workbook As Ex.Workbook
            Get
                If _wkb.IsNada AndAlso Not _name Is Nothing Then LoadWorkbook()
                Return _wkb
            End Get
        End Property

#End Region

#Region " Window "
        Private _wnd As Ex.Window
        ''' <summary>
        ''' Loads on first read only when the workbook is already loaded; it never loads the
        ''' workbook itself.
        ''' </summary>
        Protected Friend ReadOnly Property Window As Ex.Window
            Get
                If _wnd.IsNada AndAlso Not _name Is Nothing Then
                    If Not _wkb.IsNada Then LoadWindow()
                End If
                Return _wnd
            End Get
        End Property

        ''' <summary>
        ''' Native handles of the chosen window, set in LoadWindow and cleared on unload; a non-zero
        ''' _hwndDoc is how LoadWindow tells that a window was already in place.
        ''' </summary>
        Private _hwndApp As IntPtr
        Protected Friend ReadOnly Property WindowHandleApp As IntPtr
            Get
                Return _hwndApp
            End Get
        End Property

        Private _hwndDoc As IntPtr
        Protected Friend ReadOnly Property WindowHandleDoc As IntPtr
            Get
                Return _hwndDoc
            End Get
        End Property

        ''' <summary>
        ''' Last window state seen, so WindowResize raises WindowStateChange only when entering or
        ''' leaving the minimized state.
        ''' </summary>
        Private _wndState As Ex.XlWindowState

#End Region


#Region " (Un)Load "
        ''' <summary>
        ''' Releases this side's workbook and window. Events are disabled and screen updating is
        ''' forced on while windows are closed; both settings are then restored to their previous
        ''' values.
        ''' </summary>
        Public Sub UnloadObjects()

            UI.HideOverlay(SideID.both)

            ResetSheetList()

            Dim xlEnable As Boolean = xl.EnableEvents
            Dim xlScreen As Boolean = xl.ScreenUpdating
            xl.EnableEvents = False
            xl.ScreenUpdating = True

            ' Both sides share one workbook here. If this side owns window 2, it closes it.
            ' Otherwise it closes the other side's window and hands its own window and handles to
            ' the other side, so the remaining side still has a live window.
            If Me._wkb Is Oppo()._wkb AndAlso Not _wnd.IsNada Then
                ' this file was mono
                If Not _wkb.IsNada AndAlso _wkb.Windows.Count > 1 Then
                    If _wnd.WindowNumber = 2 Then
                        _wnd.Close()
                    ElseIf Not Oppo()._wnd.IsNada Then
                        Oppo()._wnd.Close()
                        Oppo()._wnd = Me._wnd
                        Oppo()._hwndDoc = Me._hwndDoc
                        Oppo()._hwndApp = Me._hwndApp
                    End If

                End If
            End If


            ' References are dropped, not closed, so the workbook stays open in Excel.
            _wkb = Nothing
            _wnd = Nothing
            _hwndApp = Nothing
            _hwndDoc = Nothing

            _isLoading = False
            errMessage = Nothing

            xl.ScreenUpdating = xlScreen
            xl.EnableEvents = xlEnable

        End Sub

        ''' <summary>
        ''' Loads only when a name is set and no workbook is held yet, then re-enables
        ''' notifications; this completes the Name setter.
        ''' </summary>
        Public Sub LoadObjects()

            If Not _name Is Nothing AndAlso _wkb Is Nothing Then
                LoadWorkbook()
                LoadWindow()
                If Not files.Project.PreventArrange Then UI.ArrangeWindows()
            End If

            PropertyChangedSuppressed = False


            ' Notifications are raised even when nothing was loaded, so bindings see a cleared
            ' name; they are skipped once the project is disposed.
            If Not files.Project.IsDisposed Then
                OnPropertyChanged("Name")
                OnPropertyChanged("Workbook")
                OnPropertyChanged("Window")
                files.OnPropertyChanged("IsValid")
                files.OnPropertyChanged("IsMono")
            End If

        End Sub

        ''' <summary>
        ''' Exits without loading when Excel is missing or not ready, when there is no project, or
        ''' when AllowClose is set, which LoadWindow does while it closes extra windows.
        ''' </summary>
        Private Sub LoadWorkbook()

            If xl Is Nothing Then Exit Sub
            If Not xl.IsReady Then Exit Sub
            If files.Project Is Nothing Then Exit Sub
            If files.Project.AllowClose Then Exit Sub

            If String.IsNullOrWhiteSpace(_name) Then Exit Sub

            ' IsValid reports False until the load ends.
            _isLoading = True

            _wkb = Nothing
            _wnd = Nothing
            _hwndDoc = Nothing
            _hwndApp = Nothing
            errMessage = Nothing


            ' The name goes through a local copy; after the call the copy is compared with _name,
            ' so a different name coming back from the load replaces the stored one.
            Dim wkb As String = _name
            _wkb = xl.LoadWorkbook(wkb, errMessage)

            ' A failed open clears the name so the side stays empty; errMessage keeps whatever the
            ' load reported.
            If _wkb Is Nothing Then
                _name = Nothing
                OnPropertyChanged("Name")
            ElseIf _name <> wkb Then
                If UI.IsOpen Then errMessage = "OneDriveSwap"
                _name = wkb
                OnPropertyChanged("Name")
            End If

            _isLoading = False

        End Sub

        ''' <summary>
        ''' Picks this side's Excel window. With an unprotected workbook and a loaded other side, it
        ''' first trims or adds windows to the expected count. It then takes window 1 for the source
        ''' and window 2 for a target whose workbook has more than one.
        ''' </summary>
        Private Sub LoadWindow()

            If xl Is Nothing Then Exit Sub
            If _wkb.IsNada Then Exit Sub
            If Not xl.IsReady Then Exit Sub

            ' A set document handle means this side already had a window; any overlay is hidden
            ' now and the windows are rearranged at the end.
            Dim bOverlayed As Boolean = Me._hwndDoc <> Nothing

            _wnd = Nothing
            _hwndApp = Nothing
            _hwndDoc = Nothing

            ' The window fields are cleared before this check, so a call made while windows are
            ' being closed leaves the side with no window.
            If files.Project.AllowClose Then Exit Sub

            If bOverlayed Then UI.HideOverlay(SideID.both)

            Dim xlScreen As Boolean = xl.ScreenUpdating
            Dim xlEvents As Boolean = xl.EnableEvents
            Try
                Dim bef As Integer
                Dim wn0 As Ex.Window = Nothing
                xl.EnableEvents = False
                xl.ScreenUpdating = True

                ' bef is the expected window count: 2 when mono and 1 otherwise.
                If Not _wkb.ProtectWindows AndAlso Not Oppo()._wkb.IsNada Then
                    ' if other file was available and protection is off

                    bef = If(Me.IsMono, 2, 1)

                    ' While extra windows are closed or created, AllowClose stays True so
                    ' LoadWorkbook and LoadWindow exit early; Finally always resets it.
                    files.Project.AllowClose = True
                    Try

                        If _wkb.Windows.Count <> bef Then
                            If _wkb.Windows.Count > bef Then
                                ' Example: a mono workbook with three windows keeps windows 1 and
                                ' 2 and closes window 3.
                                For Each wn As Ex.Window In _
                                    (From wnd In _wkb.Windows.Cast(Of Ex.Window)() Where wnd.WindowNumber > bef).ToList
                                    wn.Close()
                                Next
                            End If

                            ' Only the target adds a window: a mono target with a single window
                            ' gets a copy of window 1 with the same per-sheet views.
                            If side = SideID.tgt AndAlso _wkb.Windows.Count < bef Then CreateWindowCopy(_wkb.Windows(1))

                        End If

                    Finally
                        files.Project.AllowClose = False
                    End Try

                End If

                ' The window to use: number 2 for a target whose workbook has more than one
                ' window, number 1 otherwise.
                bef = If(side = SideID.tgt AndAlso _wkb.Windows.Count > 1, 2, 1)
                For Each w As Ex.Window In _wkb.Windows
                    Try
                        ' Errors here are ignored so one failing window does not stop the search
                        ' for wn0.
                        w.Caption = False
                        w.Visible = True
                    Catch ex As Exception
                    End Try

                    If w.WindowNumber = bef Then wn0 = w

                Next


                If Not wn0 Is Nothing Then
                    ' If the source picked the window the target already holds, the target reloads
                    ' its own window so the two sides do not share one.
                    If Me.side = SideID.src AndAlso IsMono AndAlso ExcelExtensions.WindowHandleDoc(wn0) = Oppo.WindowHandleDoc Then
                        Oppo.LoadWindow()
                    End If

                    _wnd = wn0
                    ' Recording the starting state lets the first WindowResize detect a transition
                    ' correctly.
                    _wndState = wn0.WindowState
                    _hwndApp = ExcelExtensions.WindowHandleApp(wn0)
                    _hwndDoc = ExcelExtensions.WindowHandleDoc(wn0)
                    If bOverlayed AndAlso Not files.Project.PreventArrange Then
                        UI.ArrangeWindows()
                    End If
                End If

            Catch ex As Exception
                ' Any failure is shown to the user; Excel's event and screen settings are restored
                ' in Finally either way.
                UI.Msg("Failed to load window" & vbLf & ex.Message, UI.Owner.Excel, System.Windows.MessageBoxImage.Error, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxResult.OK, "Dorveren 11")
            Finally
                xl.EnableEvents = xlEvents
                xl.ScreenUpdating = xlScreen
            End Try

        End Sub

        ''' <summary>
        ''' Opens a second window on the workbook of wnSrc and copies each worksheet's view into it.
        ''' The source window is first set to normal, and in visible SDI mode its application window
        ''' is repositioned with r when r.ShrinkFromEdge returns True.
        ''' </summary>
        Private Sub CreateWindowCopy(wnSrc As Ex.Window)

            Dim Exc As Ex.Application = wnSrc.Application
            Dim xlScreen As Boolean = Exc.ScreenUpdating
            Dim xlEvents As Boolean = Exc.EnableEvents
            Exc.EnableEvents = False
            wnSrc.WindowState = Ex.XlWindowState.xlNormal

            If xl.IsSDI AndAlso xl.Visible Then
                Dim hwnd As IntPtr = ExcelExtensions.WindowHandleApp(wnSrc)

                Dim r As RECT = NativeMethods.GetWindowRect(hwnd)
                If r.ShrinkFromEdge Then
                    SetWindowPlace(hwnd, r, SW.ShowNoActivate)
                End If

            End If


            Exc = wnSrc.Application
            ' Screen updating is on while the new window is created and off while the views are
            ' copied; afterwards both settings go back to their saved values.
            Exc.ScreenUpdating = True

            Dim wnTgt As Ex.Window = wnSrc.Workbook.NewWindow
            Exc.ScreenUpdating = False

            CopyWorkspace(wnSrc, wnTgt)

            Exc.ScreenUpdating = xlScreen
            Exc.EnableEvents = xlEvents

            If xl.IsSDI Then
                NativeMethods.SetTopLessNoActivate(ExcelExtensions.WindowHandleApp(wnTgt))
                NativeMethods.SetTopLessNoActivate(ExcelExtensions.WindowHandleApp(wnSrc))
            End If

        End Sub

        ''' <summary>
        ''' Snapshot of the view a window shows for its active sheet: zoom, display of formulas,
        ''' gridlines and headings, freeze, split position and the scroll origins of the first and
        ''' last panes.
        ''' </summary>
        Private Class Workspace

            Private ReadOnly wZoom As Integer

            Private ReadOnly bFreeze As Boolean
            Private ReadOnly bForm As Boolean
            Private ReadOnly bGrid As Boolean
            Private ReadOnly bHead As Boolean

            Private ReadOnly cSplit As Integer
            Private ReadOnly cScroll1 As Integer
            Private ReadOnly cScrollN As Integer

            Private ReadOnly rSplit As Integer
            Private ReadOnly rScroll1 As Integer
            Private ReadOnly rScrollN As Integer

            Public Sub New(w As Ex.Window)

                wZoom = w.Zoom

                bFreeze = w.FreezePanes
                bForm = w.DisplayFormulas
                bGrid = w.DisplayGridlines
                bHead = w.DisplayHeadings

                cSplit = w.SplitColumn
                rSplit = w.SplitRow
                cScroll1 = w.Panes(1).ScrollColumn
                rScroll1 = w.Panes(1).ScrollRow
                cScrollN = w.Panes(w.Panes.Count).ScrollColumn
                rScrollN = w.Panes(w.Panes.Count).ScrollRow

                ' Runs only when the window is split both ways and panes 1 and 2 start on
                ' different rows.
                If cSplit > 0 AndAlso rSplit > 0 AndAlso w.Panes(1).VisibleRange.Row <> w.Panes(2).VisibleRange.Row Then
                    'solves an issue in Excel (re-split must trigger the internal setting of r1c1)
                    w.FreezePanes = False
                    w.Split = False
                    w.ScrollColumn = cScroll1
                    w.ScrollRow = rScroll1
                    w.SplitColumn = cSplit
                    w.SplitRow = rSplit
                    w.FreezePanes = bFreeze

                    With w.Panes(w.Panes.Count)
                        .Activate()
                        .ScrollColumn = cScrollN
                        .ScrollRow = rScrollN
                    End With
                End If

            End Sub

            ''' <summary>
            ''' Applies the snapshot to the given window for its active sheet; split, freeze and
            ''' scroll are written only when a split exists. Example: rSplit = 1, cSplit = 0 and a
            ''' last pane scrolled to row 40, column 1 give the same split and scroll, with cell A40
            ''' selected.
            ''' </summary>
            Public Sub Write(w As Ex.Window)

                w.Zoom = wZoom

                w.DisplayFormulas = bForm
                w.DisplayGridlines = bGrid
                w.DisplayHeadings = bHead

                If cSplit > 0 OrElse rSplit > 0 Then

                    w.SplitColumn = cSplit
                    w.SplitRow = rSplit

                    ' The first pane's scroll is set before freezing, so the frozen area starts at
                    ' the same row and column as in the source.
                    w.Panes(1).ScrollColumn = cScroll1
                    w.Panes(1).ScrollRow = rScroll1

                    w.FreezePanes = bFreeze

                    With w.Panes(w.Panes.Count)
                        .Activate()
                        .ScrollColumn = cScrollN
                        .ScrollRow = rScrollN
                    End With

                    ' Needs the active sheet to be a worksheet; CopyWorkspace activates only
                    ' worksheets before calling Write.
                    CType(CType(w.ActiveSheet, Ex.Worksheet).Cells(rScrollN, cScrollN), Ex.Range).Select()

                End If
            End Sub

        End Class

        ''' <summary>
        ''' Window properties describe only the active sheet, so each worksheet is activated in
        ''' turn. It is first activated in the source window to capture its Workspace, then in the
        ''' target window to write that snapshot back.
        ''' </summary>
        Private Sub CopyWorkspace(wnSrc As Ex.Window, wnTgt As Ex.Window)

            Dim ws As New Dictionary(Of Ex.Worksheet, Workspace)
            ' A non-worksheet active sheet gives Nothing, and the original sheet is then not
            ' re-activated.
            Dim wksSrc As Ex.Worksheet = If(TypeOf wnSrc.ActiveSheet Is Ex.Worksheet, wnSrc.ActiveSheet, Nothing)

            wnSrc.Activate()
            For Each wks As Ex.Worksheet In wnSrc.Workbook.Worksheets
                wks.Activate()
                ws.Add(wks, New Workspace(wnSrc))
            Next

            If Not wksSrc Is Nothing Then wksSrc.Activate()

            wnTgt.Activate()
            For Each wks As Ex.Worksheet In ws.Keys
                wks.Activate()
                ws(wks).Write(wnTgt)
            Next

            ' Ends with the originally active sheet and the source window active again.
            If Not wksSrc Is Nothing Then wksSrc.Activate()
            wnSrc.Activate()

        End Sub

        ''' <summary>
        ''' The other side, found as 1 - side, which relies on src being 0 and tgt being 1.
        ''' </summary>
        Private Function Oppo() As FileSide
            Return files.File(1 - side)
        End Function

        ''' <summary>
        ''' True only when both sides hold the same workbook object.
        ''' </summary>
        Friend Function IsMono() As Boolean
            Return Not _wkb Is Nothing AndAlso Not Oppo()._wkb Is Nothing AndAlso _wkb Is Oppo()._wkb
        End Function

#End Region


        ''' <summary>
        ''' Any selection change in this workbook clears the project's IsSelected flag and calls
        ''' xl.ScreenUpdate.
        ''' </summary>
        Private Sub _wkb_SheetSelectionChange(Sh As Object, Target As Ex.Range) Handles _wkb.SheetSelectionChange
            With files.Project
                If .IsSelected Then
                    .IsSelected = False
                    xl.ScreenUpdate()
                End If
            End With
        End Sub

        ''' <summary>
        ''' Clears IsSelected when this side has a window. In MDI mode xl.ScreenUpdate is then
        ''' called; otherwise this side's overlay is hidden. Reading Window here may load it.
        ''' </summary>
        Private Sub _wkb_WindowActivate(Wn As Ex.Window) Handles _wkb.WindowActivate
            If Window IsNot Nothing AndAlso files.Project.IsSelected Then
                files.Project.IsSelected = False
                If xl.IsMDI Then
                    xl.ScreenUpdate()
                Else
                    UI.HideOverlay(side)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Workbook events fire for every window of the workbook, so only the window whose caption
        ''' matches this side's window is tracked. Ignored in MDI mode; errors are swallowed.
        ''' </summary>
        Private Sub _wkb_WindowResize(Wn As Ex.Window) Handles _wkb.WindowResize
            Try
                If Window Is Nothing OrElse xl.IsMDI Then
                    Exit Sub
                Else
                    UI.HideOverlay(side) ' for multi-monitor setups
                End If

                If Wn.Caption = Window.Caption Then

                    ' Example: normal to minimized raises (side, True); minimized to maximized
                    ' raises (side, False) and records xlNormal; maximized to normal raises
                    ' nothing.
                    Select Case Wn.WindowState
                        Case Ex.XlWindowState.xlMinimized
                            If _wndState <> Ex.XlWindowState.xlMinimized Then
                                _wndState = Ex.XlWindowState.xlMinimized
                                RaiseEvent WindowStateChange(side, True)
                            End If
                        Case Else
                            If _wndState = Ex.XlWindowState.xlMinimized Then
                                _wndState = Ex.XlWindowState.xlNormal
                                RaiseEvent WindowStateChange(side, False)
                            End If
                    End Select

                End If
            Catch
            End Try
        End Sub

    End Class


End Class
