' Spinning busy indicator. When the canvas loads, twelve ellipses are laid out along an arc with
' fading opacity. While the control is visible, a 150 ms dispatcher timer turns the rotation
' transform by 36 degrees per tick. Hiding or unloading the control stops the timer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace Wpf
Partial Friend Class ProgressCircle
    Private ReadOnly _timer As DispatcherTimer

    Public Sub New()

        ' Bound to the control's dispatcher at Send priority, so ticks run on the UI thread ahead
        ' of ordinary work.
        _timer = New DispatcherTimer(DispatcherPriority.Send, Me.Dispatcher) With {.Interval = TimeSpan.FromMilliseconds(150)}

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Friend Sub AnimationStart()
        ' Start adds the tick handler and Stop removes it, so the two calls should alternate; each
        ' Start also resets the angle to 0.
        AddHandler _timer.Tick, AddressOf OnAnimationTick
        Transformer.Angle = 0
        _timer.Start()
    End Sub

    Friend Sub AnimationStop()
        RemoveHandler _timer.Tick, AddressOf OnAnimationTick
        _timer.Stop()
    End Sub

    Private Sub OnAnimationTick(ByVal sender As Object, ByVal e As EventArgs)
        ' Ten ticks make a full turn, 1.5 seconds; from 324, adding 36 gives 360, which Mod wraps
        ' to 0.
        Transformer.Angle = (Transformer.Angle + 36) Mod 360
    End Sub

    Private Sub SetPosition(ByVal ellipse As Shapes.Ellipse, ByVal pos As Integer, ByVal incr As Double)
        ' Radius 45 shifted by 45 keeps both coordinates in 0 to 90; pos 0 gives top 0, left 45,
        ' and pos 4 at 90 degrees gives top 45, left 0.
        ellipse.SetValue(Canvas.TopProperty, 45 * (1 - Math.Cos(pos * incr)))
        ellipse.SetValue(Canvas.LeftProperty, 45 * (1 - Math.Sin(pos * incr)))
    End Sub

    Private Sub _canvas_Loaded(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles _canvas.Loaded
        ' Clearing first keeps a reload from adding a second set of ellipses.
        _canvas.Children.Clear()
        For i As Integer = 0 To 11
            ' Opacity falls from 1 to 1 - 11/16 = 0.3125 for the last ellipse.
            Dim ellipse As New Shapes.Ellipse With {.Opacity = 1 - (i / 16)}
            ' The step is pi/8, 22.5 degrees, so the twelve ellipses span 0 to 247.5 degrees, an
            ' arc rather than a full circle.
            SetPosition(ellipse, i, 1 * Math.PI * 0.25 / 2)
            _canvas.Children.Add(ellipse)
        Next
    End Sub

    Private Sub _canvas_Unloaded(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles _canvas.Unloaded
        ' Stopping on unload keeps the timer from ticking for a control that has left the tree.
        AnimationStop()
    End Sub

    Private Sub me_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles MyBase.IsVisibleChanged
        If IsVisible Then
            AnimationStart()
        Else
            AnimationStop()
        End If
    End Sub
End Class
End Namespace
