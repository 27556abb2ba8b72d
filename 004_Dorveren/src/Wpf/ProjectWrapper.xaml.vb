#Region "Imports"
Imports System.Windows
Imports System.Windows.Forms.Integration
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports Dorveren.Wpf.Localization
Imports Dorveren.Wpf.Windowing
Imports Dorveren.Wpf.Imaging
Imports ActiproSoftware.Windows.Themes
Imports Microsoft.Office.Core
Imports System.Windows.Controls.Primitives
#End Region

Namespace Wpf


Friend Class ProjectWrapper

#Region "Fields"
    ' Variables describing Form's pixel size on screen and the screen's dpi
    Private mSource As HwndSource
    Private mMatrix As Matrix
    Friend WithEvents mForm As ProjectForm
    Friend AllowResize As Boolean
#End Region

    Sub New()

        DataContext = sy

        ' Cette méthode est requise par le Concepteur WPF.
        InitializeComponent()

        ' Ajoutez tout code d'initialisation après l'appel à InitializeComponent().
        CommandBindings.Add(New CommandBinding(Commands.DockLeft, AddressOf OnClick))
        CommandBindings.Add(New CommandBinding(Commands.DockFloat, AddressOf OnClick))
        CommandBindings.Add(New CommandBinding(Commands.DockRight, AddressOf OnClick))
        CommandBindings.Add(New CommandBinding(Commands.FormClose, AddressOf OnClick))
        CommandBindings.Add(New CommandBinding(Commands.FormMinimize, AddressOf OnClick))

        ' Apply the current culture's font now, since the event only fires on later changes.
        OnUICultureChanged(Nothing, EventArgs.Empty)

        AddHandler CultureManager.UICultureChanged, AddressOf OnUICultureChanged
        AddHandler ThemeManager.CurrentThemeChanged, AddressOf OnCurrentThemeChanged

        If xl.Version = "16.0" AndAlso My.Computer.Info.OSVersion.StartsWith("10.") Then
            _StatusBarTitle.Height = 32
            ' A negative bottom margin equal to the bar's height lets the content start at the
            ' bar's top, so the bar overlays it instead of pushing it down.
            _StatusBarTitle.Margin = New Thickness(0, 0, 0, -32)
            _Adorner.Margin = New Thickness(0, 4, 0, 0)  ' ajouté le 05/04/2022
        End If

        sy.ActiveProject.PreventArrange = False
    End Sub

#Region "UserControl"
    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        mSource = TryCast(PresentationSource.FromVisual(Me), HwndSource)
        mMatrix = mSource.CompositionTarget.TransformToDevice ' used to convert the WPF dimensions to screen dimensions

        ' Ensure that the native themes (XP, Aero, etc.) are turned on
        If Not ThemeManager.GetAreNativeThemesEnabled(Me) Then
            ThemeManager.SetAreNativeThemesEnabled(Me, True)
        End If

        ' Set the window's theme to match the application's current theme
        If ThemeManager.GetTheme(Me) <> ThemeManager.CurrentTheme Then
            ThemeManager.SetTheme(Me, ThemeManager.CurrentTheme)
        End If

        ' Turn off the default resizer provided by WPF (seems to always anchor at the bottom-right corner)
        _Resizer.HorizontalAlignment = HorizontalAlignment.Left
        _Resizer.VerticalAlignment = VerticalAlignment.Top
        Me.SizeResizer()
        ' Size sync stays off until here because mMatrix is only read from the presentation source
        ' once loaded.
        AllowResize = True
    End Sub

    Private Sub ParentForm_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mForm.SizeChanged
        ' Synchronize the WPF ResizableContentControl with the hosted WinForm's size
        If mForm.WindowState = FormWindowState.Normal AndAlso AllowResize Then
            ' The flag breaks the loop of form resize, then SizeResizer, then
            ' _Resizer.SizeChanged, then form resize again. DoEvents pumps the queued layout and
            ' size events while the flag is still False.
            AllowResize = False
            Me.SizeResizer()
            Application.DoEvents()
            AllowResize = True
        End If
    End Sub

    Private Sub ParentForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles mForm.FormClosed
        ' Detach from the shared culture and theme events once the hosting form is closed
        RemoveHandler CultureManager.UICultureChanged, AddressOf OnUICultureChanged
        RemoveHandler ThemeManager.CurrentThemeChanged, AddressOf OnCurrentThemeChanged
    End Sub

    Private Sub MoveSize_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles _Resizer.SizeChanged
        ' Synchronize the WinForms resizer with the WPF resizer
        If AllowResize Then
            ' WPF sizes are device-independent units, while ClientSize is in pixels. At 144 dpi
            ' the matrix scales by 1.5, so 400 x 300 becomes 600 x 450.
            mForm.ClientSize = Me.GetDrawingSize(Me.GetPixelSize(e.NewSize))
        End If
    End Sub

    Public Sub SizeResizer()
        _Resizer.Width = Me.ActualWidth
        _Resizer.Height = Me.ActualHeight
    End Sub

    Public Function GetPixelSize(ByVal size As Size) As Size
        ' Return the pixel size of the WPF resizer from the WPF size
        Return CType(mMatrix.Transform(CType(size, Vector)), Size)
    End Function

    ''' <summary>
    ''' The narrowing from Double to Integer rounds to nearest, ties to even: 450.5 gives 450 and
    ''' 451.5 gives 452.
    ''' </summary>
    Public Function GetDrawingSize(ByVal size As Size) As System.Drawing.Size
        ' Return the drawing size of the WinForms docker from the WPF size
        Return New System.Drawing.Size(size.Width, size.Height)
    End Function

    Private Sub MoveSize_Redirect(ByVal e As HitTestValues)
        ' Avoid the multithreaded apartment exception by issue the relay events not to the underlying WinForm,
        ' but to the Windows message pump.
        ReleaseCapture()
        ' Capture is released first because WPF holds the mouse after the press. &HA1 is
        ' WM_NCLBUTTONDOWN: passing the hit-test value makes Windows run its own move or size loop
        ' on the form, as if its non-client area had been pressed there.
        SendMessage(mForm.Handle, &HA1, CInt(e), 0)
    End Sub

    ' The points used in our HitTest
    Private Enum HitTestValues
        HTERROR = (-2)
        HTTRANSPARENT = (-1)
        HTNOWHERE = 0
        HTCLIENT = 1
        HTCAPTION = 2
        HTSYSMENU = 3
        HTGROWBOX = 4
        HTMENU = 5
        HTHSCROLL = 6
        HTVSCROLL = 7
        HTMINBUTTON = 8
        HTMAXBUTTON = 9
        HTLEFT = 10
        HTRIGHT = 11
        HTTOP = 12
        HTTOPLEFT = 13
        HTTOPRIGHT = 14
        HTBOTTOM = 15
        HTBOTTOMLEFT = 16
        HTBOTTOMRIGHT = 17
        HTBORDER = 18
        HTOBJECT = 19
        HTCLOSE = 20
        HTHELP = 21
    End Enum

    Private Declare Sub ReleaseCapture Lib "user32.DLL" ()
    Private Declare Sub SendMessage Lib "user32.DLL" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer)

#End Region

    Private mResizeDirection As HitTestValues
    Private Sub MoveSize_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles _Resizer.MouseDown, _StatusBarTitle.MouseDown, _ProjectControl.MouseDown
        ' If the user is clicking on the margins ad dragging, redirect the message to the underlying WinForm
        If e.LeftButton = MouseButtonState.Pressed Then
            ' mResizeDirection holds whatever the last MouseMove worked out. HTNOWHERE lets the
            ' press reach the control underneath.
            If mResizeDirection <> HitTestValues.HTNOWHERE Then
                MoveSize_Redirect(mResizeDirection)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub MoveSize_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _Resizer.MouseMove, _StatusBarTitle.MouseMove, _ProjectControl.MouseMove
        ' Determine what part of the form the user is pressing on, to handle size change and drag on mouse down
        Dim pos As Point = e.GetPosition(_Resizer)

        Select Case True
            ' Edges are tested before the caption, so the top 4 units of the title bar resize
            ' rather than move. Left and right win over top and bottom, so corners size
            ' horizontally only. Positions are always measured against _Resizer, whatever the
            ' sender.
            Case pos.X <= 4
                mResizeDirection = HitTestValues.HTLEFT
            Case pos.X >= (_Resizer.ActualWidth - 4)
                mResizeDirection = HitTestValues.HTRIGHT
            Case pos.Y <= 4
                mResizeDirection = HitTestValues.HTTOP
            Case pos.Y >= (_Resizer.ActualHeight - 4)
                mResizeDirection = HitTestValues.HTBOTTOM
            Case sender Is _StatusBarTitle
                mResizeDirection = HitTestValues.HTCAPTION
            Case Else
                mResizeDirection = HitTestValues.HTNOWHERE
        End Select

        ' Change the cursor to match what can be done there
        Select Case mResizeDirection
            Case HitTestValues.HTLEFT, HitTestValues.HTRIGHT
                Mouse.OverrideCursor = Cursors.SizeWE
            Case HitTestValues.HTTOP, HitTestValues.HTBOTTOM
                Mouse.OverrideCursor = Cursors.SizeNS
            Case Else
                ' Keeps it turned off
                Select Case True
                    ' Only the sizing cursors set here are cleared. Wait and AppStarting cursors
                    ' set elsewhere are left alone.
                    Case Mouse.OverrideCursor Is Nothing, Mouse.OverrideCursor Is Cursors.AppStarting, Mouse.OverrideCursor Is Cursors.Wait
                        ' do nothing
                    Case Mouse.OverrideCursor Is Cursors.SizeWE
                        Mouse.OverrideCursor = Nothing
                    Case Mouse.OverrideCursor Is Cursors.SizeNS
                        Mouse.OverrideCursor = Nothing
                End Select
        End Select
        ' Marking the move handled stops it bubbling from _StatusBarTitle or _ProjectControl up to
        ' _Resizer. A second run there would see a different sender and replace HTCAPTION with
        ' HTNOWHERE.
        e.Handled = True
    End Sub

    Private Sub OnClick(sender As Object, e As ExecutedRoutedEventArgs)
        '' Execute the commands from the buttons
        Dim button As Object = e.OriginalSource
        e.Handled = True


        Select Case True
            Case button Is btnClose
                mForm.Close()
            Case button Is btnMinimize
                mForm.WindowState = FormWindowState.Minimized
            Case button Is btnDockLeft
                sy.Settings.FormDockPosition = MsoCTPDockPosition.msoCTPDockPositionLeft
            Case button Is btnDockRight
                sy.Settings.FormDockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
            Case button Is btnDockFloat
                sy.Settings.FormDockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating
        End Select
    End Sub

    Private Sub OnUICultureChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' On layout culture changed
        If sy.UICulture.TwoLetterISOLanguageName = "ja" Then
            Me.FontFamily = New FontFamily("Meiryo UI")
            Me.FontSize = 10.5
        Else
            Me.FontFamily = New FontFamily("Segoe UI")
            Me.FontSize = 12
        End If
    End Sub

    Private Sub OnCurrentThemeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Apply the new theme on the control's own dispatcher
        Me.Dispatcher.Invoke(Sub()
                                 ThemeManager.SetTheme(Me, ThemeManager.CurrentTheme)
                             End Sub)
    End Sub

End Class
End Namespace
