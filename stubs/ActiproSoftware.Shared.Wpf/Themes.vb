' Compile-time stand-in for the outside control library ActiproSoftware.Shared.Wpf (namespace
' ActiproSoftware.Windows.Themes), which can't be had here: only the types and members Dorveren
' calls. Catalogs and the current theme are recorded; no theme is rendered or applied.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media

Namespace ActiproSoftware.Windows.Themes

    Public Enum ThemeName
        MetroWhite
        MetroLight
        MetroDark
    End Enum

    Public NotInheritable Class ThemeManager
        Private Sub New()
        End Sub

        Private Shared ReadOnly catalogs As New Dictionary(Of String, ThemeCatalogBase)
        ''' <summary>
        ''' BeginUpdate and EndUpdate count this level, but nothing reads it, so nothing waits for
        ''' the outermost EndUpdate. In the library, theme changes made between the two calls are
        ''' applied together at the end. A surplus EndUpdate is ignored rather than taking the count
        ''' below zero.
        ''' </summary>
        Private Shared updateLevel As Integer

        Public Shared Property CurrentTheme As String
        Public Shared Property AreNativeThemesEnabled As Boolean

        Public Shared Sub BeginUpdate()
            updateLevel += 1
        End Sub

        Public Shared Sub EndUpdate()
            If updateLevel > 0 Then updateLevel -= 1
        End Sub

        ''' <summary>A later catalog under the same name replaces the earlier one.</summary>
        Public Shared Sub RegisterThemeCatalog(name As String, catalog As ThemeCatalogBase)
            catalogs(name) = catalog
        End Sub

        Public Shared ReadOnly ThemeProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Theme", GetType(String), GetType(ThemeManager))

        Public Shared Function GetTheme(element As DependencyObject) As String
            Return CStr(element.GetValue(ThemeProperty))
        End Function

        Public Shared Sub SetTheme(element As DependencyObject, value As String)
            element.SetValue(ThemeProperty, value)
        End Sub
    End Class

    Public MustInherit Class ThemeCatalogBase
        Public Overridable ReadOnly Property DictionaryReferences As IEnumerable(Of ThemedResourceDictionaryReference)
            Get
                Return New ThemedResourceDictionaryReference() {}
            End Get
        End Property
    End Class

    Public Class ThemedResourceDictionaryReference
        Public Property LocationUri As Uri
        Public Property Themes As String()
    End Class

    Public Class TintedThemeCatalog
        Inherits ThemeCatalogBase
        ''' <summary>
        ''' The base theme argument is ignored, so the catalog keeps no link to the theme it tints.
        ''' In the library the custom theme is built from that base theme, with its tint groups
        ''' applied.
        ''' </summary>
        Public Sub New(customTheme As String, baseTheme As String)
            Me.CustomTheme = customTheme
        End Sub
        Public ReadOnly Property CustomTheme As String
        Public ReadOnly Property TintGroups As New TintGroupCollection
    End Class

    Public Class TintGroup
        Public Sub New(name As String, tint As Color, excludedResourceKeys As ResourceKey())
            Me.Name = name
            Me.Tint = tint
            Me.ExcludedResourceKeys = excludedResourceKeys
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Tint As Color
        Public ReadOnly Property ExcludedResourceKeys As ResourceKey()
    End Class

    Public Class TintGroupCollection
        Inherits Collection(Of TintGroup)
        Public Sub AddRange(names As IEnumerable(Of String), tint As Color)
            For Each name In names
                Add(New TintGroup(name, tint, New ResourceKey() {}))
            Next
        End Sub
    End Class

    Public NotInheritable Class TintGroupNames
        Private Sub New()
        End Sub
        Public Const List As String = "List"
        Public Const RibbonTabItemState As String = "RibbonTabItemState"
        Public Const WindowTitleBarButton As String = "WindowTitleBarButton"
    End Class

    ''' <summary>Named sets of tint groups. The stand-in's sets hold the group names Dorveren itself names.</summary>
    Public NotInheritable Class TintGroupSets
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property [Default] As IEnumerable(Of String) = {"Window", "Edit", "List", "TabControl", "TabItem", "Expander"}
        Public Shared ReadOnly Property ApplicationMenu As IEnumerable(Of String) = {"BackstageTabControl", "BackstageHeaderSeparator"}
        Public Shared ReadOnly Property State As IEnumerable(Of String) = {"EditSelection", TintGroupNames.RibbonTabItemState}
    End Class

    Public NotInheritable Class AssetResourceKeys
        Private Sub New()
        End Sub
        Private Shared Function Key(name As String) As ResourceKey
            Return New ComponentResourceKey(GetType(AssetResourceKeys), name)
        End Function
        Public Shared ReadOnly ListBackgroundDisabledBrushKey As ResourceKey = Key("ListBackgroundDisabledBrushKey")
        Public Shared ReadOnly ListBackgroundNormalBrushKey As ResourceKey = Key("ListBackgroundNormalBrushKey")
        Public Shared ReadOnly ListBorderDisabledBrushKey As ResourceKey = Key("ListBorderDisabledBrushKey")
        Public Shared ReadOnly ListBorderNormalBrushKey As ResourceKey = Key("ListBorderNormalBrushKey")
        Public Shared ReadOnly ListGridLineBackgroundNormalBrushKey As ResourceKey = Key("ListGridLineBackgroundNormalBrushKey")
        Public Shared ReadOnly ListRowAlternateBackgroundNormalBrushKey As ResourceKey = Key("ListRowAlternateBackgroundNormalBrushKey")
        Public Shared ReadOnly ListRowBackgroundNormalBrushKey As ResourceKey = Key("ListRowBackgroundNormalBrushKey")
        Public Shared ReadOnly ListToggleButtonExpansionBackgroundCheckedBrushKey As ResourceKey = Key("ListToggleButtonExpansionBackgroundCheckedBrushKey")
        Public Shared ReadOnly ListToggleButtonExpansionBackgroundNormalBrushKey As ResourceKey = Key("ListToggleButtonExpansionBackgroundNormalBrushKey")
        Public Shared ReadOnly ListToggleButtonExpansionBorderCheckedBrushKey As ResourceKey = Key("ListToggleButtonExpansionBorderCheckedBrushKey")
        Public Shared ReadOnly ListToggleButtonExpansionBorderNormalBrushKey As ResourceKey = Key("ListToggleButtonExpansionBorderNormalBrushKey")
        Public Shared ReadOnly ListToggleButtonExpansionForegroundCheckedBrushKey As ResourceKey = Key("ListToggleButtonExpansionForegroundCheckedBrushKey")
        Public Shared ReadOnly ListToggleButtonExpansionForegroundHoverBrushKey As ResourceKey = Key("ListToggleButtonExpansionForegroundHoverBrushKey")
        Public Shared ReadOnly ListToggleButtonExpansionForegroundNormalBrushKey As ResourceKey = Key("ListToggleButtonExpansionForegroundNormalBrushKey")
        Public Shared ReadOnly ToolBarButtonBackgroundCheckedHoverBrushKey As ResourceKey = Key("ToolBarButtonBackgroundCheckedHoverBrushKey")
        Public Shared ReadOnly ToolBarButtonBackgroundCheckedNormalBrushKey As ResourceKey = Key("ToolBarButtonBackgroundCheckedNormalBrushKey")
        Public Shared ReadOnly ToolBarButtonBackgroundHoverBrushKey As ResourceKey = Key("ToolBarButtonBackgroundHoverBrushKey")
        Public Shared ReadOnly ToolBarButtonBackgroundOpenedBrushKey As ResourceKey = Key("ToolBarButtonBackgroundOpenedBrushKey")
        Public Shared ReadOnly ToolBarButtonBackgroundPressedBrushKey As ResourceKey = Key("ToolBarButtonBackgroundPressedBrushKey")
        Public Shared ReadOnly ToolBarButtonBorderHoverBrushKey As ResourceKey = Key("ToolBarButtonBorderHoverBrushKey")
        Public Shared ReadOnly ToolBarButtonBorderOpenedBrushKey As ResourceKey = Key("ToolBarButtonBorderOpenedBrushKey")
        Public Shared ReadOnly ToolBarButtonBorderPressedBrushKey As ResourceKey = Key("ToolBarButtonBorderPressedBrushKey")
        Public Shared ReadOnly ToolBarButtonForegroundHoverBrushKey As ResourceKey = Key("ToolBarButtonForegroundHoverBrushKey")
        Public Shared ReadOnly ToolBarDropDownGlyphBackgroundNormalBrushKey As ResourceKey = Key("ToolBarDropDownGlyphBackgroundNormalBrushKey")
        Public Shared ReadOnly WindowTitleBarButtonForegroundActiveDisabledBrushKey As ResourceKey = Key("WindowTitleBarButtonForegroundActiveDisabledBrushKey")
        Public Shared ReadOnly WindowTitleBarButtonForegroundActiveNormalBrushKey As ResourceKey = Key("WindowTitleBarButtonForegroundActiveNormalBrushKey")
        Public Shared ReadOnly WindowTitleBarButtonForegroundInactiveDisabledBrushKey As ResourceKey = Key("WindowTitleBarButtonForegroundInactiveDisabledBrushKey")
        Public Shared ReadOnly WindowTitleBarButtonForegroundInactiveNormalBrushKey As ResourceKey = Key("WindowTitleBarButtonForegroundInactiveNormalBrushKey")
    End Class

    ''' <summary>Registers one catalog of type T under the type's name.</summary>
    Public MustInherit Class ThemeCatalogRegistrarBase(Of T As {ThemeCatalogBase, New})
        Public Shared Sub Register()
            ThemeManager.RegisterThemeCatalog(GetType(T).Name, New T)
        End Sub
    End Class

    ''' <summary>
    ''' This class overrides nothing, so its DictionaryReferences is the base class's empty array.
    ''' The library's catalog lists the resource dictionaries of its themes; registering this one
    ''' makes no resource available.
    ''' </summary>
    Public Class ThemesMetroThemeCatalog
        Inherits ThemeCatalogBase
    End Class

    Public Class ThemesOfficeThemeCatalog
        Inherits ThemeCatalogBase
    End Class

    Public NotInheritable Class ThemesMetroThemeCatalogRegistrar
        Inherits ThemeCatalogRegistrarBase(Of ThemesMetroThemeCatalog)
    End Class

    ''' <summary>The chrome of a window, set on it through the attached property Chrome.</summary>
    Public Class WindowChrome
        Inherits DependencyObject

        Public Shared ReadOnly ChromeProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Chrome", GetType(WindowChrome), GetType(WindowChrome))

        Public Shared Function GetChrome(window As Window) As WindowChrome
            Return CType(window.GetValue(ChromeProperty), WindowChrome)
        End Function

        Public Shared Sub SetChrome(window As Window, value As WindowChrome)
            window.SetValue(ChromeProperty, value)
        End Sub

        Public Property GlassThickness As Thickness
        Public Property IconMargin As Thickness
        Public Property ResizeBorderThickness As Thickness
    End Class

End Namespace
