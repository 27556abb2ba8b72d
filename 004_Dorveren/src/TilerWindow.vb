''' <summary>
''' Wraps one top-level window handle for the tiler and positions it from rectangles held on the
''' shared Tiler. Refresh snapshots the window's restored bounds, its caption with "- Excel"
''' stripped, whether it is a report, and whether it is hidden, minimized or maximized. Dest turns
''' Place and Shift into a target rectangle. Show uses that rectangle and the snapshot to set
''' z-order, corner style and show command, then re-reads bounds and minimized state. LoadComparer
''' orders windows by Index, and LoadedComparer orders them by Place and then Index; both treat
''' windows with the same handle as equal.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class TilerWindow
    ' ======================================================================
    ' Class has logic to handle windows corners (sq or round) under windows 11
    ' ======================================================================
    Friend Shared Tiler As Tiler

    ' ======================================================================
    Public ReadOnly Property Handle As IntPtr
    Public Property Index As Integer
    Public Property Place As Tiler.Places
    Public Property Shift As Integer
    Public ReadOnly Property IsHidden As Boolean
    Public ReadOnly Property IsIconic As Boolean
    Public ReadOnly Property IsZoomed As Boolean
    Public ReadOnly Property WindowRect As NativeMethods.RECT
    Public ReadOnly Property Dest As NativeMethods.RECT
        Get
            Select Case Place
                Case Tiler.Places.Source : Return Tiler.rcSrc
                Case Tiler.Places.Target : Return Tiler.rcTgt
                Case Tiler.Places.Report : Return Tiler.rcRept
                ' Parked and any other place fan out from a base rectangle by Shift. A report
                ' shifts only sideways, by two zone widths per step: with Shift 3 and zoneX 20, it
                ' is offset 120 across. Other windows shift one zone per step on both axes, giving
                ' a diagonal cascade.
                Case Else
                    If IsReport Then
                        ' In a property getter, assigning to the property name sets the value it
                        ' returns. Here it acts as a working copy that Move then offsets.
                        Dest = Tiler.rcRept
                        Dest.Move(2 * Shift * Tiler.zoneX, 0)
                    Else
                        Dest = Tiler.rcPark
                        Dest.Move(1 * Shift * Tiler.zoneX, Shift * Tiler.zoneY)
                    End If
            End Select
            Return Dest
        End Get
    End Property
    Public ReadOnly Property WindowText As String
    Public ReadOnly Property IsReport As Boolean

    ' ======================================================================
    Public Sub New(hWnd As IntPtr, index As Integer)
        Handle = hWnd
        Me.Index = index
        Place = Tiler.Places.Parked
        ' Fills the snapshot fields immediately, so they are valid as soon as the object exists.
        Refresh()
    End Sub
    Public Sub Refresh()
        ' Takes the normal position from the placement, so a minimized or maximized window still
        ' reports its restored bounds.
        _WindowRect = NativeMethods.GetWindowPlace(Handle).normalPosition
        _WindowText = GetCaption(Handle)
        ' Must run after WindowText is set. It matches the start of the stripped caption against
        ' the two report prefixes from resources.
        _IsReport = WindowText.StartsWith(My.Resources.Report_WorkbookName) OrElse WindowText.StartsWith(My.Resources.Report_Info_Report)
        _IsHidden = Not NativeMethods.IsWindowVisible(Handle)
        _IsIconic = NativeMethods.IsIconic(Handle)
        _IsZoomed = NativeMethods.IsZoomed(Handle)
    End Sub

    Public Sub Hide()
        NativeMethods.ShowWindow(Handle, NativeMethods.SW.Hide)
    End Sub
    Public Sub Show(hAfter As IntPtr)
        Dim opt As NativeMethods.SW
        ' On Windows 11, source and target windows get square corners. Other windows are switched
        ' back only while they are visible.
        If IsWin11() Then
            Select Case Place
                Case Tiler.Places.Source,
                     Tiler.Places.Target : NativeMethods.DwmSquareCorners(Handle, True, "Show")
                Case Else : If NativeMethods.IsWindowVisible(Handle) Then NativeMethods.DwmSquareCorners(Handle, False, "Show")
            End Select
        End If
        ' This reads live visibility, not the IsHidden snapshot. A visible window is reordered and
        ' placed directly with a non-activating choice for report and parked windows.
        If NativeMethods.IsWindowVisible(Handle) Then
            Select Case Place
                Case Tiler.Places.Source,
                     Tiler.Places.Target : opt = NativeMethods.SW.ShowNormal
                Case Tiler.Places.Report : opt = NativeMethods.SW.ShowNoActivate
                ' The numeric SW values cast here pick one command for minimized or report windows
                ' and another for the rest.
                Case Else : opt = CType(If(IsIconic OrElse IsReport, 7, 4), NativeMethods.SW)
            End Select
            NativeMethods.SetZorder(Handle, hAfter, False)
            NativeMethods.SetWindowPlace(Handle, Dest, opt)
        Else
            Select Case Place
                Case Tiler.Places.Source,
                     Tiler.Places.Target : opt = NativeMethods.SW.ShowNormal
                Case Tiler.Places.Report : opt = NativeMethods.SW.ShowNormal
                ' A hidden window gets its own pair of numeric SW values, again split on minimized
                ' or report.
                Case Else : opt = CType(If(IsIconic OrElse IsReport, 2, 1), NativeMethods.SW)
            End Select
            NativeMethods.SetZorder(Handle, hAfter, False)
            ' A hidden window is shown before placement. If the snapshot says it was minimized, it
            ' is restored first so it is not placed while still minimized.
            NativeMethods.ShowWindow(Handle, NativeMethods.SW.Show)
            If IsIconic Then NativeMethods.ShowWindow(Handle, NativeMethods.SW.Restore)
            NativeMethods.SetWindowPlace(Handle, Dest, opt)
        End If
        ' Only the bounds and minimized state are re-read after placement. IsHidden, IsZoomed and
        ' the caption keep their values from the last Refresh.
        _WindowRect = NativeMethods.GetWindowPlace(Handle).normalPosition
        _IsIconic = NativeMethods.IsIconic(Handle)
    End Sub
    Public Overrides Function ToString() As String
        ' Place is left-aligned in 8 characters so Index and caption line up in trace output.
        Return String.Format("{0,-8} {1} {2}", Place, Index, WindowText)
    End Function
    ''' <summary>
    ''' Maps p into an x-by-y grid over r, clamping points left of or above r to cell 0. With p.X -
    ''' r.Left = 150, x = 4 and r.Width = 600, the column is 600 \ 600 = 1.
    ''' </summary>
    Private Function GetZone(p As NativeMethods.PT, r As NativeMethods.RECT, x As Integer, y As Integer) As NativeMethods.PT
        Return New NativeMethods.PT With {
            .X = (Math.Max(0, p.X - r.Left) * x) \ r.Width,
            .Y = (Math.Max(0, p.Y - r.Top) * y) \ r.Height
        }
    End Function
    Private Shared Function GetCaption(ByVal h As IntPtr) As String
        ' Removes every "- Excel" in the caption and trims, so "Book1 - Excel" becomes "Book1".
        Return NativeMethods.GetWindowText(h).Replace("- Excel", "").Trim
    End Function

End Class
Friend Class LoadComparer : Inherits Comparer(Of TilerWindow)
    ''' <summary>
    ''' A shared handle gives 0 first. Otherwise only Index decides the order.
    ''' </summary>
    Public Overrides Function Compare(x As TilerWindow, y As TilerWindow) As Integer
        Dim result As Integer
        If x.Handle.Equals(y.Handle) Then
            result = 0
        Else
            result = 0
            If result = 0 Then result = x.Index.CompareTo(y.Index)
        End If
        Return result
    End Function
    Private Function CompareZone(one As NativeMethods.PT, two As NativeMethods.PT) As Integer
        ' Orders by a weighted key, X \ 4 + Y, so rows dominate columns. For example, (8,1) has
        ' key 3 and (0,2) has key 2, so (0,2) comes first. Ties fall back to X, then Y.
        Dim result As Integer = CInt((one.X \ 4) + one.Y).CompareTo(CInt((two.X \ 4) + two.Y))
        If result = 0 Then result = one.X.CompareTo(two.X)
        If result = 0 Then result = one.Y.CompareTo(two.Y)
        Return result
    End Function
End Class
Friend Class LoadedComparer : Inherits Comparer(Of TilerWindow)
    Public Overrides Function Compare(x As TilerWindow, y As TilerWindow) As Integer
        Dim result As Integer
        If x.Handle.Equals(y.Handle) Then
            result = 0
        Else
            ' Order depends on the numeric order of the Places enum members, then on Index within
            ' a place.
            result = x.Place.CompareTo(y.Place)
            If result = 0 Then result = x.Index.CompareTo(y.Index)
        End If
        Return result
    End Function
End Class
