' Builds and caches the WPF brushes for the color grid. It keeps a flat picker list of theme
' colors followed by Excel colors, a brush list for each theme, and, for each purpose, the
' selected picker brush. Each list is built lazily on first read and rebuilt after its field is
' cleared. PropertyChanged tells bindings when the theme index or picker list changes. Selected
' indexes into PickerBrushes, so stored indexes depend on this list keeping the same order.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Namespace Wpf
Class ColorGridBrushData
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Nothing means not built yet; the getter fills it and ResetPickersBrushes clears it.
    ''' </summary>
    Private _PickerBrushes As List(Of SolidColorBrush)
    Private _ThemeBrushes As Dictionary(Of String, List(Of SolidColorBrush))

    ''' <summary>
    ''' Holds one entry per ColorPurpose value in enum order, with Nothing for a purpose that has no
    ''' color.
    ''' </summary>
    Private _selected As List(Of SolidColorBrush)

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property PickerBrushes As List(Of SolidColorBrush)
        Get

            If _PickerBrushes Is Nothing Then
                _PickerBrushes = New List(Of SolidColorBrush)

                ' Theme colors are added first, so low indexes refer to theme colors and Excel
                ' colors follow after them.
                For Each tc As KeyValuePair(Of String, System.Drawing.Color) In ColorTables.ThemeColors
                    ' Only R, G and B are copied and FromRgb sets alpha to 255, so every brush is
                    ' opaque.
                    Dim brush As New SolidColorBrush(Media.Color.FromRgb(tc.Value.R, tc.Value.G, tc.Value.B))
                    ' The attached category groups the item under a heading in the popup gallery,
                    ' and the screen tip header shows the color's name.
                    brush.SetValue(ActiproSoftware.Windows.Controls.Ribbon.Controls.PopupGallery.CategoryProperty, "Theme Colors")
                    brush.SetValue(ActiproSoftware.Windows.Controls.Ribbon.Controls.GalleryItem.ScreenTipHeaderProperty, tc.Key)
                    _PickerBrushes.Add(brush)
                Next
                For Each ec As KeyValuePair(Of String, System.Drawing.Color) In ColorTables.ExcelColors
                    Dim brush As New SolidColorBrush(Media.Color.FromRgb(ec.Value.R, ec.Value.G, ec.Value.B))
                    brush.SetValue(ActiproSoftware.Windows.Controls.Ribbon.Controls.PopupGallery.CategoryProperty, "Excel Colors")
                    brush.SetValue(ActiproSoftware.Windows.Controls.Ribbon.Controls.GalleryItem.ScreenTipHeaderProperty, ec.Key)
                    _PickerBrushes.Add(brush)

                Next

            End If

            Return _PickerBrushes
        End Get
    End Property

    Public ReadOnly Property ThemeBrushes As Dictionary(Of String, List(Of SolidColorBrush))
        Get
            If _ThemeBrushes Is Nothing Then
                _ThemeBrushes = New Dictionary(Of String, List(Of SolidColorBrush))


                For Each theme As KeyValuePair(Of String, System.Drawing.Color()) In ColorTables.ThemeList

                    Dim brushes As New List(Of SolidColorBrush)
                    For Each col As System.Drawing.Color In theme.Value
                        Dim b As New SolidColorBrush(Color.FromRgb(col.R, col.G, col.B))
                        brushes.Add(b)
                    Next

                    _ThemeBrushes.Add(theme.Key, brushes)


                Next
            End If

            Return _ThemeBrushes
        End Get
    End Property

    Public Property ThemeIndex() As Integer
        Get
            Return ColorTables.ThemeIndex
        End Get
        Set(value As Integer)
            ' The index is stored in ColorTables, then the picker cache is cleared so the next
            ' read rebuilds it.
            ColorTables.ThemeIndex = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ThemeIndex"))
            ResetPickersBrushes()
        End Set
    End Property

    Public ReadOnly Property Selected() As List(Of SolidColorBrush)
        Get
            If _selected Is Nothing Then
                _selected = New List(Of SolidColorBrush)
                ' Enum.GetValues returns the values in ascending order, so entry i belongs to the
                ' i-th purpose value.
                For Each p As Object In [Enum].GetValues(GetType(ColorMap.ColorPurpose))
                    Dim idx As Integer = My.Globals.sy.Colors.SelectedIndex(CType(p, ColorMap.ColorPurpose))
                    ' A negative stored index means no color. For example, an index of 3 selects
                    ' the fourth picker brush.
                    _selected.Add(If(idx < 0, Nothing, PickerBrushes(idx)))
                Next
            End If

            Return _selected

        End Get

    End Property

    Friend Sub ResetSelected()
        ' No change notification is raised here; the list is rebuilt from the stored indexes on
        ' the next read.
        _selected = Nothing
    End Sub

    Friend Sub ResetPickersBrushes()
        ' A rebuild creates new brush instances, so a reference held to an old brush is no longer
        ' found by IndexOf.
        _PickerBrushes = Nothing
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PickerBrushes"))

    End Sub

End Class

End Namespace
