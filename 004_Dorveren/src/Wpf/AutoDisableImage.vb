' When the control is disabled, draws its image greyed instead of using the default rendering. A
' bitmap source is converted to a grey pixel format and masked with the original so its
' transparent areas stay transparent. A drawing image is cloned and every fill and stroke brush in
' its geometry is recoloured slate grey. Anything else, or an enabled control, falls back to the
' base rendering.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media

Namespace Wpf
Class AutoDisableImage
    Inherits Image
    Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
        If Not IsEnabled Then
            Dim s As BitmapSource = TryCast(Source, BitmapSource)
            If s IsNot Nothing Then
                ' Gray32Float carries no alpha, so the original image as opacity mask restores the
                ' shape outline.
                OpacityMask = New ImageBrush(Source)
                s = New FormatConvertedBitmap(s, PixelFormats.Gray32Float, Nothing, 0)
                dc.DrawImage(s, New Rect(New Point(), RenderSize))
                Return
            ElseIf Source IsNot Nothing Then
                ' CloneCurrentValue gives a modifiable copy, so recolouring leaves the shared
                ' source untouched.
                Dim s2 As DrawingImage = TryCast(Source.CloneCurrentValue, DrawingImage)
                If s2 IsNot Nothing Then
                    Dim g As DrawingGroup = Nothing
                    If TypeOf s2.Drawing Is GeometryDrawing Then
                        ' A single geometry is wrapped in a group so the loop below handles both
                        ' shapes of drawing alike.
                        g = New DrawingGroup()
                        g.Children.Add(s2.Drawing)
                    ElseIf TypeOf s2.Drawing Is DrawingGroup Then
                        g = DirectCast(s2.Drawing, DrawingGroup)
                    End If
                    If g IsNot Nothing Then
                        ' The loop treats every child of the group as a GeometryDrawing.
                        For Each gd As GeometryDrawing In g.Children
                            If gd.Brush IsNot Nothing Then gd.Brush = Brushes.LightSlateGray
                            If (gd.Pen IsNot Nothing) AndAlso (gd.Pen.Brush IsNot Nothing) Then gd.Pen.Brush = Brushes.LightSlateGray
                        Next
                        dc.DrawImage(s2, New Rect(New Point(), RenderSize))
                        Return
                    End If
                End If
            End If
        End If


        ' Reached when enabled, or when the source is neither a bitmap nor a drawing image with a
        ' usable drawing.
        MyBase.OnRender(dc)
    End Sub
End Class
End Namespace
