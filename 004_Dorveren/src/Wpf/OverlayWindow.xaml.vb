' Shows a borderless, click-through snapshot of a document window placed over that window and
' stacked relative to the application window. CaptureWindow renders the document window into a
' bitmap scaled by the DPI ratio. It blanks the area of its last visible "XLCTL" child with the
' bottom-right pixel colour and makes that colour transparent. The image goes into backBrush, and
' hiding the overlay drops it again.
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging

Namespace Wpf
Partial Class OverlayWindow
    Private ReadOnly _wih As WindowInteropHelper = New WindowInteropHelper(Me)
    Private _Side As SideID = SideID.none

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' A zero style removes caption and border; WS_EX_TOOLWINDOW keeps it off the taskbar and
        ' WS_EX_TRANSPARENT lets mouse input pass through.
        NativeMethods.SetWindowLong(Handle, NativeMethods.WindowLongs.GWL_STYLE, 0)
        NativeMethods.SetWindowLong(Handle, NativeMethods.WindowLongs.GWL_EXSTYLE, CInt(
                                NativeMethods.WindowStylesEx.WS_EX_TOOLWINDOW Or
                                NativeMethods.WindowStylesEx.WS_EX_TRANSPARENT))
    End Sub

    Private Sub OverlayWindow_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Releases the captured image while hidden; the IsLoaded check skips the change raised
        ' before the template exists.
        If IsLoaded AndAlso e.NewValue = False Then
            backBrush.ImageSource = Nothing
        End If
    End Sub

    Public ReadOnly Property Side As SideID
        Get
            Return _Side
        End Get
    End Property

    Public ReadOnly Property Handle As IntPtr
        Get
            Return _wih.Handle
        End Get
    End Property

    Public Sub CaptureWindow(side As SideID, hApp As IntPtr, hDoc As IntPtr)
        _Side = side
        ' Clearing the old image and pumping messages lets the overlay repaint empty before the
        ' new capture.
        If IsVisible Then
            backBrush.ImageSource = Nothing
        End If
        UI.DoEvents(False, "CaptureWindow")

        ' Ratio of the document window's DPI to the system DPI, e.g. 144 / 96 = 1.5, used to size
        ' the bitmap and the clip.
        Dim scale As Double = CDbl(DpiHelper.WindowDPI(hDoc)) / DpiHelper.SystemDPI
        Dim wr As NativeMethods.RECT = NativeMethods.GetWindowRect(hDoc)
        Dim wrc As NativeMethods.RECT = wr.Scaled(scale)

        Using b As New Bitmap(wrc.Width, wrc.Height)
            Using g As Graphics = Graphics.FromImage(b)
                NativeMethods.PrintWindow(hDoc, g.GetHdc, 0)
                g.ReleaseHdc()
                ' The bottom-right pixel is taken as the background colour that becomes
                ' transparent.
                Dim bg As Color = b.GetPixel(b.Width - 1, b.Height - 1)
                Dim lastXlCtl As IntPtr = NativeMethods.GetChildWindows(hDoc, "XLCTL").Last
                If NativeMethods.IsWindowVisible(lastXlCtl) Then
                    Dim wrw As NativeMethods.RECT = NativeMethods.GetWindowRect(lastXlCtl).Scaled(scale)
                    ' The child's rectangle is made relative to the bitmap origin, e.g. child left
                    ' 300 in a window at left 100 gives x 200.
                    Dim clip As Rectangle = New Rectangle(wrw.Left - wrc.Left, wrw.Top - wrc.Top, wrw.Width, wrw.Height)
                    g.SetClip(clip)
                    g.Clear(bg)
                    g.ResetClip()
                End If
                b.MakeTransparent(bg)
            End Using
            Dim h As IntPtr = b.GetHbitmap
            backBrush.ImageSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(h, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)
            ' The GDI bitmap handle is deleted once the BitmapSource has been built from it.
            NativeMethods.DeleteObject(h)
        End Using

        If Not IsVisible Then Show()
        ' On a DPI mismatch the overlay is first moved without resizing, so the next call sets
        ' size and z-order at the document's position.
        If DpiHelper.WindowDPI(Handle) <> DpiHelper.WindowDPI(hDoc) Then NativeMethods.SetWindowPos(Handle, 0, wr.Left, wr.Top, 0, 0, _
                NativeMethods.SWP.NOSIZE Or NativeMethods.SWP.NOZORDER Or NativeMethods.SWP.NOACTIVATE Or NativeMethods.SWP.SHOWWINDOW)
        Dim hAppBottom As IntPtr = NativeMethods.GetWindowPtr(hApp, 3)
        NativeMethods.SetWindowPos(Handle, hAppBottom, wr.Left, wr.Top, wr.Width, wr.Height, _
            NativeMethods.SWP.NOACTIVATE Or NativeMethods.SWP.SHOWWINDOW)
    End Sub

End Class
End Namespace
