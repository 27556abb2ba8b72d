' Keeps the two Excel windows of the active project scrolled in step and reports user selections
' and sheet switches that involve a compared pair. A ContextIdle dispatcher timer polls the active
' window's scroll position, maps it through the active pair's row and column lookup, and scrolls
' the opposite window. After each sync the timer runs at a faster interval, then falls back after
' several quiet ticks. Excel selection and sheet-activation events raise this class's own events,
' and IsSelecting blocks polling and re-entry while a selection is handled.
Imports System.ComponentModel
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Windows
Imports Excel = Microsoft.Office.Interop.Excel
Imports MsoTriState = Microsoft.Office.Core.MsoTriState

Namespace UX
<ComVisible(False)>
Friend Class ScrollMonitor
Private WithEvents timer As New Threading.DispatcherTimer(Threading.DispatcherPriority.ContextIdle) With {.Interval = tsBase, .IsEnabled = False}
Private WithEvents sySet As My.MySettings = My.MySettings.Default
Private WithEvents xlApp As Excel.Application
Friend Event UserSelectionChanged(side As SideID, result As IResult)
Friend Event UserSheetChanged(side As SideID, pair As Pair)

''' <summary>
''' Last known scroll column and row per side, indexed by SideID, with 1 - sd giving the other side,
''' so src and tgt must be 0 and 1; -1 means unknown.
''' </summary>
Private col(1) As Integer
Private row(1) As Integer
''' <summary>
''' Active sheet, side and scroll position seen on the previous tick, used to skip ticks where
''' nothing moved.
''' </summary>
Private _wks As String, _side As SideID, _col As Integer, _row As Integer
Private tsBase As TimeSpan = TimeSpan.FromMilliseconds(1000), tsBoost As TimeSpan = TimeSpan.FromMilliseconds(200)
''' <summary>
''' Counts unchanged ticks while at the boost interval; on reaching 5 the interval goes back to the
''' base, e.g. five quiet 200 ms ticks, then 1000 ms.
''' </summary>
Private iBoost As Integer

Public Sub New()
IsAllowed = sySet.SynchronizedScrolling
End Sub

Public Property IsSelecting As Boolean
Public Property IsAllowed As Boolean
''' <summary>
''' Setting True can still leave the timer stopped, because Enable disables again when scrolling is
''' not allowed or the UI is closed.
''' </summary>
Public Property IsEnabled As Boolean
    Get
        Return timer.IsEnabled
    End Get
    Set(value As Boolean)
        If value Then Enable()
        If Not value Then Disable()
    End Set
End Property

Private Sub Disable()
timer.IsEnabled = False
' Clearing xlApp detaches the WithEvents handlers, so selection and sheet events stop along with
' polling.
xlApp = Nothing
End Sub

Private Sub Enable()
If Not IsAllowed OrElse Not UI.IsOpen Then Disable() : Exit Sub

' Positions reset only on a stopped-to-running change, so the first tick after enabling treats
' every axis as moved.
If Not timer.IsEnabled Then
    row = {-1, -1}
    col = {-1, -1}
    timer.Interval = tsBase
    timer.IsEnabled = True
End If

If xlApp Is Nothing Then xlApp = My.Globals.xl
End Sub

''' <summary>
''' Values of zero or less leave the stored entry unchanged; both arrays need at least two elements.
''' </summary>
Public Sub UpdatePositions(cols As Integer(), rows As Integer())
If cols(0) > 0 Then col(0) = cols(0)
If cols(1) > 0 Then col(1) = cols(1)
If rows(0) > 0 Then row(0) = rows(0)
If rows(1) > 0 Then row(1) = rows(1)
End Sub

''' <summary>
''' Reads the last pane, which is the scrolling pane when the window is split or frozen. On failure
''' the ByRef values stay as passed, which is why callers preset -1.
''' </summary>
Friend Sub GetScroll(w As Excel.Window, ByRef col As Integer, ByRef row As Integer)
Try
    With w.Panes(w.Panes.Count)
        col = .ScrollColumn
        row = .ScrollRow
    End With
Catch ex As Exception
End Try
End Sub

Friend Sub SetScroll(w As Excel.Window, col As Integer, row As Integer)
Try
    With w.Panes(w.Panes.Count)
        ' Excel scroll positions start at 1, so a -1 placeholder becomes 1.
        .ScrollColumn = Math.Max(1, col)
        .ScrollRow = Math.Max(1, row)
    End With
Catch ex As Exception
End Try
End Sub

Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
' Any failing statement is skipped and execution resumes at the next one.
On Error GoTo L0
Dim pj As Project = My.Globals.sy.ActiveProject, pr As Pair = pj?.ActivePair
' AndAlso binds tighter than OrElse, and pr is Nothing whenever pj is, so this stops on a closed
' UI or no project.
If Not UI.IsOpen OrElse pj Is Nothing AndAlso pr Is Nothing Then Disable() : Exit Sub
If IsSelecting OrElse UI.IsProcessing OrElse Not My.Globals.xl.EnableEvents Then Exit Sub
If Not My.Globals.xl.IsReady Then Exit Sub
If My.Globals.xl.ActiveWindow Is Nothing Then Exit Sub
If pj Is Nothing OrElse pj.IsDisposed OrElse pj.AllowClose Then Exit Sub
If Not pj.Files.IsValid OrElse pj.Window(SideID.src) Is Nothing OrElse pj.Window(SideID.tgt) Is Nothing Then Exit Sub
Dim sd As SideID, win As Excel.Window, cwin As Excel.Window, ws As Excel.Worksheet, cws As Excel.Worksheet
' Matches the active window's document handle against the project's two windows; any other window
' is ignored.
Select Case My.Globals.xl.WindowHandleDoc(My.Globals.xl.ActiveWindow)
Case My.Globals.xl.WindowHandleDoc(pj.Window(SideID.src)) : sd = SideID.src
Case My.Globals.xl.WindowHandleDoc(pj.Window(SideID.tgt)) : sd = SideID.tgt
Case Else : Exit Sub
End Select
win = pj.Window(sd)
cwin = pj.Window(1 - sd)
ws = TryCast(win.ActiveSheet, Excel.Worksheet)
cws = TryCast(cwin.ActiveSheet, Excel.Worksheet)
If ws Is Nothing OrElse cws Is Nothing Then Exit Sub
Dim col0 As Integer = -1, row0 As Integer = -1
GetScroll(win, col0, row0)

If _wks = ws.Name AndAlso _side = sd AndAlso _col = col0 AndAlso _row = row0 Then
    If timer.Interval = tsBoost Then
        If iBoost < 5 Then iBoost += 1
        If iBoost = 5 Then timer.Interval = tsBase : iBoost = 0
    End If
    Exit Sub
End If

_wks = ws.Name : _side = sd : _row = row0 : _col = col0

' With no usable pair for the sheets shown, raw coordinates are copied, e.g. column 3 row 40 on
' this side scrolls the other window to column 3 row 40.
If pr Is Nothing OrElse pr.IsDisposed OrElse ws IsNot pr(sd).Worksheet OrElse cws IsNot pr(1 - sd).Worksheet Then
        
    Dim coli As Integer = -1, rowi As Integer = -1
    GetScroll(cwin, coli, rowi)

    If col0 <> coli OrElse row0 <> rowi Then
        SetScroll(cwin, col0, row0)
        timer.Interval = tsBoost
        iBoost = 0
    End If
    
    Exit Sub
End If


Dim ccol As Integer = -1, crow As Integer = -1
If col(sd) <> col0 Then
    ' The copy holds the old counterpart value, so the other window scrolls only when the mapped
    ' position actually changes. For example, row moves 10 to 12, LocateRow gives 15, old target
    ' row was 13: row becomes {12, 15} and crow is 15.
    Dim co = col.Clone
    
    col(sd) = col0
    Dim coli As Integer = pr.LocateCol(sd, col0)

    If coli > 0 AndAlso coli <> co(1 - sd) Then col(1 - sd) = coli : ccol = coli
End If

If row(sd) <> row0 Then
    Dim ro = row.Clone

    row(sd) = row0
    Dim rowi As Integer = pr.LocateRow(sd, row0)

    If rowi > 0 And rowi <> ro(1 - sd) Then row(1 - sd) = rowi : crow = rowi
End If

If crow <> -1 OrElse ccol <> -1 Then
    UI.HideOverlay(SideID.none)
    ' An axis left at -1 keeps the other window's current position on that axis.
    Dim ccur As Integer = -1, rcur As Integer = -1
    GetScroll(cwin, ccur, rcur)
    SetScroll(cwin, If(ccol <> -1, ccol, ccur), If(crow <> -1, crow, rcur))
    ' Restarts the fast interval and its quiet-tick count after each sync.
    timer.Interval = tsBoost
    iBoost = 0
End If
Exit Sub
L0:
Resume Next
End Sub

Private Sub xlApp_SheetSelectionChange(Sh As Object, rng As Excel.Range) Handles xlApp.SheetSelectionChange
If IsSelecting OrElse rng Is Nothing Then Exit Sub
Try
    If Not My.Globals.xl.IsReady Then Exit Sub
Catch ex As Exception : Exit Sub
End Try

Try
    Dim pj As Project = My.Globals.sy.ActiveProject, pr As Pair
    If pj Is Nothing OrElse pj.IsDisposed Then Exit Sub
    pr = pj.ActivePair
    If pr Is Nothing OrElse pr.IsDisposed OrElse Not pr.IsMapped Then Exit Sub
    
    Dim sd As SideID

    ' The side is found by sheet identity plus overlap with the pair's range, with source checked
    ' first.
    If Sh Is pr.Source.Worksheet AndAlso xlApp.Intersect(rng, pr.Source.Range) IsNot Nothing Then
    sd = SideID.src
    
    ElseIf Sh Is pr.Target.Worksheet AndAlso xlApp.Intersect(rng, pr.Target.Range) IsNot Nothing Then
    sd = SideID.tgt
    
    Else
    sd = SideID.none
    End If

    If sd <> SideID.none Then
    Dim res = pr.LocateResult(sd, rng)
    
    If res IsNot Nothing Then
    IsSelecting = True
    UI.HideOverlay(SideID.none)
    RaiseEvent UserSelectionChanged(sd, res)
    End If
    End If
Catch ex As Exception
Finally
    ' Always cleared, so a failed lookup or handler cannot leave polling blocked.
    If IsSelecting Then IsSelecting = False
End Try
End Sub

Private Sub xlApp_SheetActivate(Sh As Object) Handles xlApp.SheetActivate
If IsSelecting OrElse Sh Is Nothing OrElse TypeOf Sh IsNot Excel.Worksheet Then Exit Sub
Dim pj As Project = My.Globals.sy.ActiveProject
If pj Is Nothing OrElse pj.IsDisposed Then Exit Sub

Dim ws As Excel.Worksheet = Sh
' Only the first pair owning the activated sheet counts; if it is already active, no event is
' raised.
For Each pr In pj.Pairs
    If pr.IsDisposed Then Continue For
    
    Dim sd As SideID
    If ws Is pr(SideID.src).Worksheet Then
        sd = SideID.src
    ElseIf ws Is pr(SideID.tgt).Worksheet Then
        sd = SideID.tgt
    Else
        Continue For
    End If

    If pr Is pj.ActivePair Then Exit For
    RaiseEvent UserSheetChanged(sd, pr) : Exit For
Next
End Sub

Private Sub sySet_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles sySet.PropertyChanged
If e.PropertyName = "SynchronizedScrolling" Then
    IsAllowed = sySet.SynchronizedScrolling
    ' Turning the setting on starts polling only if the UI is open; turning it off also detaches
    ' the Excel events.
    IsEnabled = sySet.SynchronizedScrolling
End If
End Sub
End Class
End Namespace
