' Compile-time stand-in for the outside control library ActiproSoftware.Ribbon.Wpf (namespaces
' ActiproSoftware.Windows.Controls.Ribbon, .Ribbon.UI and ActiproSoftware.Products.Ribbon), which
' can't be had here: only the types and members Dorveren calls. No templates and no rendering.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Markup
Imports ActiproSoftware.Windows
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls

<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/ribbon", "ActiproSoftware.Windows.Controls.Ribbon")>
<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/ribbon", "ActiproSoftware.Windows.Controls.Ribbon.Controls")>
<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/ribbon", "ActiproSoftware.Windows.Controls.Ribbon.Input")>

Namespace ActiproSoftware.Windows.Controls.Ribbon

    Public Enum QuickAccessToolBarLocation
        Above
        Below
    End Enum

    ''' <summary>A window that hosts a ribbon; it carries a WindowChrome from the start.</summary>
    Public Class RibbonWindow
        Inherits Window
        Public Sub New()
            Themes.WindowChrome.SetChrome(Me, New Themes.WindowChrome)
        End Sub
    End Class

    ''' <summary>The ribbon: its items are the Tabs.</summary>
    Public Class Ribbon
        Inherits System.Windows.Controls.ItemsControl

        Public Shared ReadOnly ApplicationMenuProperty As DependencyProperty =
            DependencyProperty.Register("ApplicationMenu", GetType(Object), GetType(Ribbon))

        Public Property ApplicationMenu As Object
            Get
                Return GetValue(ApplicationMenuProperty)
            End Get
            Set(value As Object)
                SetValue(ApplicationMenuProperty, value)
            End Set
        End Property

        Public ReadOnly Property TabPanelItems As New ObservableCollection(Of Object)
        Public ReadOnly Property QuickAccessToolBarItems As New ObservableCollection(Of Object)

        ''' <summary>
        ''' These three are plain CLR properties here, while the library's Ribbon exposes such
        ''' settings as dependency properties. A XAML binding, style setter or animation aimed at
        ''' them therefore fails in this stub, and setting them raises no change notification.
        ''' </summary>
        Public Property IsTitleBarAreaVisible As Boolean = True
        Public Property QuickAccessToolBarLocation As QuickAccessToolBarLocation = QuickAccessToolBarLocation.Below
        Public Property IsApplicationMenuOpen As Boolean

        Public Shared ReadOnly IsMinimizedProperty As DependencyProperty =
            DependencyProperty.Register("IsMinimized", GetType(Boolean), GetType(Ribbon), New PropertyMetadata(False, AddressOf OnIsMinimizedChanged))

        Public Property IsMinimized As Boolean
            Get
                Return CBool(GetValue(IsMinimizedProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsMinimizedProperty, value)
            End Set
        End Property

        Private Shared Sub OnIsMinimizedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, Ribbon).RaiseEvent(New BooleanPropertyChangedRoutedEventArgs(IsMinimizedChangedEvent, CBool(e.OldValue), CBool(e.NewValue)))
        End Sub

        Public Shared ReadOnly IsMinimizedChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("IsMinimizedChanged",
            RoutingStrategy.Bubble, GetType(EventHandler(Of BooleanPropertyChangedRoutedEventArgs)), GetType(Ribbon))

        Public Custom Event IsMinimizedChanged As EventHandler(Of BooleanPropertyChangedRoutedEventArgs)
            AddHandler(value As EventHandler(Of BooleanPropertyChangedRoutedEventArgs))
                [AddHandler](IsMinimizedChangedEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of BooleanPropertyChangedRoutedEventArgs))
                [RemoveHandler](IsMinimizedChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As BooleanPropertyChangedRoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Private _selectedTab As Tab

        ''' <summary>Setting it raises SelectedTabChanging, then SelectedTabChanged.</summary>
        Public Property SelectedTab As Tab
            Get
                Return _selectedTab
            End Get
            Set(value As Tab)
                If value Is _selectedTab Then Return
                Dim oldTab = _selectedTab
                [RaiseEvent](New TabPropertyChangingRoutedEventArgs(SelectedTabChangingEvent, oldTab, value))
                _selectedTab = value
                [RaiseEvent](New TabPropertyChangedRoutedEventArgs(SelectedTabChangedEvent, oldTab, value))
            End Set
        End Property

        Public Shared ReadOnly SelectedTabChangingEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedTabChanging",
            RoutingStrategy.Bubble, GetType(EventHandler(Of TabPropertyChangingRoutedEventArgs)), GetType(Ribbon))

        Public Custom Event SelectedTabChanging As EventHandler(Of TabPropertyChangingRoutedEventArgs)
            AddHandler(value As EventHandler(Of TabPropertyChangingRoutedEventArgs))
                [AddHandler](SelectedTabChangingEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of TabPropertyChangingRoutedEventArgs))
                [RemoveHandler](SelectedTabChangingEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As TabPropertyChangingRoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Shared ReadOnly SelectedTabChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedTabChanged",
            RoutingStrategy.Bubble, GetType(EventHandler(Of TabPropertyChangedRoutedEventArgs)), GetType(Ribbon))

        Public Custom Event SelectedTabChanged As EventHandler(Of TabPropertyChangedRoutedEventArgs)
            AddHandler(value As EventHandler(Of TabPropertyChangedRoutedEventArgs))
                [AddHandler](SelectedTabChangedEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of TabPropertyChangedRoutedEventArgs))
                [RemoveHandler](SelectedTabChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As TabPropertyChangedRoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event
    End Class

End Namespace

Namespace ActiproSoftware.Windows.Controls.Ribbon.UI

    Public NotInheritable Class RibbonMeasurements
        Private Sub New()
        End Sub
        Public Shared Property BackstageTabWidth As Double = 130
        Public Shared Property TabMinHeight As Double = 24
    End Class

End Namespace

Namespace ActiproSoftware.Products.Ribbon

    Public Enum SRName
        RibbonApplicationRecentPin
        RibbonApplicationRecentUnpin
        RibbonBackstageNewTag
        RibbonBackstageSaveAsTabDescriptionText
        RibbonMenuToggleCollapse
        RibbonMenuToggleExpand
    End Enum

    ''' <summary>The library's UI strings; a custom string replaces the built-in one of that name.</summary>
    Public NotInheritable Class SR
        Private Sub New()
        End Sub
        Private Shared ReadOnly customStrings As New Dictionary(Of String, String)
        ''' <summary>
        ''' The string is stored, but nothing reads the dictionary, so a custom string never reaches
        ''' the UI. In the library it replaces the built-in text wherever the ribbon shows it. Keys
        ''' are plain strings here, not SRName values.
        ''' </summary>
        Public Shared Sub SetCustomString(name As String, value As String)
            customStrings(name) = value
        End Sub
    End Class

End Namespace
