' Compile-time stand-in for the outside control library ActiproSoftware.Ribbon.Wpf (namespace
' ActiproSoftware.Windows.Controls.Ribbon.Controls), which can't be had here: only the types and
' members Dorveren calls. No templates and no rendering: each control is the plain WPF type it
' derives from; events are raised where a property they report changes.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports ActiproSoftware.Windows
Imports ActiproSoftware.Windows.DocumentManagement

Namespace ActiproSoftware.Windows.Controls.Ribbon.Controls

    Public Class ExecuteRoutedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(routedEvent As RoutedEvent)
            MyBase.New(routedEvent)
        End Sub
    End Class

    Public Class TabPropertyChangingRoutedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(routedEvent As RoutedEvent, oldValue As Tab, newValue As Tab)
            MyBase.New(routedEvent)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub
        Public ReadOnly Property OldValue As Tab
        Public ReadOnly Property NewValue As Tab
    End Class

    Public Class TabPropertyChangedRoutedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(routedEvent As RoutedEvent, oldValue As Tab, newValue As Tab)
            MyBase.New(routedEvent)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub
        Public ReadOnly Property OldValue As Tab
        Public ReadOnly Property NewValue As Tab
    End Class

    Public Class Backstage
        Inherits System.Windows.Controls.TabControl
    End Class

    Public Class BackstageTab
        Inherits System.Windows.Controls.TabItem
    End Class

    Public Class Separator
        Inherits System.Windows.Controls.Separator
    End Class

    ''' <summary>Lists its manager's Documents, each in a button that sends ApplicationCommands.Open with its document.</summary>
    Public Class RecentDocumentMenu
        Inherits Menu

        Public Shared ReadOnly RecentDocumentManagerProperty As DependencyProperty =
            DependencyProperty.Register("RecentDocumentManager", GetType(RecentDocumentManager), GetType(RecentDocumentMenu),
                New PropertyMetadata(Nothing, Sub(d, e) CType(d, RecentDocumentMenu).ItemsSource = CType(e.NewValue, RecentDocumentManager)?.Documents))

        Public Property RecentDocumentManager As RecentDocumentManager
            Get
                Return CType(GetValue(RecentDocumentManagerProperty), RecentDocumentManager)
            End Get
            Set(value As RecentDocumentManager)
                SetValue(RecentDocumentManagerProperty, value)
            End Set
        End Property

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New System.Windows.Controls.Button With {.Command = System.Windows.Input.ApplicationCommands.Open}
        End Function

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            CType(element, System.Windows.Controls.Button).CommandParameter = item
        End Sub
    End Class

    Public Class ButtonGroup
        Inherits System.Windows.Controls.ItemsControl
    End Class

    Public Class Menu
        Inherits System.Windows.Controls.ItemsControl
    End Class

    ''' <summary>A ribbon tab; its items are the Groups.</summary>
    Public Class Tab
        Inherits System.Windows.Controls.ItemsControl
    End Class

    Public Class Group
        Inherits System.Windows.Controls.ItemsControl
    End Class

    Public Class Button
        Inherits System.Windows.Controls.Control

        ' The command the control sends (the real control is an ICommandSource).
        Public Shared ReadOnly CommandProperty As DependencyProperty = System.Windows.Controls.Primitives.ButtonBase.CommandProperty.AddOwner(GetType(Button))

        ''' <summary>
        ''' Clicking does nothing in this stub: nothing raises Click or executes Command, which is
        ''' only stored. The Actipro ribbon button, in contrast, raises Click and executes its
        ''' Command when the user clicks it.
        ''' </summary>
        Public Property Command As System.Windows.Input.ICommand
            Get
                Return CType(GetValue(CommandProperty), System.Windows.Input.ICommand)
            End Get
            Set(value As System.Windows.Input.ICommand)
                SetValue(CommandProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ImageSourceSmallProperty As DependencyProperty =
            DependencyProperty.Register("ImageSourceSmall", GetType(ImageSource), GetType(Button))

        Public Property ImageSourceSmall As ImageSource
            Get
                Return CType(GetValue(ImageSourceSmallProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(ImageSourceSmallProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Click",
            RoutingStrategy.Bubble, GetType(EventHandler(Of ExecuteRoutedEventArgs)), GetType(Button))

        Public Custom Event Click As EventHandler(Of ExecuteRoutedEventArgs)
            AddHandler(value As EventHandler(Of ExecuteRoutedEventArgs))
                [AddHandler](ClickEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of ExecuteRoutedEventArgs))
                [RemoveHandler](ClickEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As ExecuteRoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event
    End Class

    Public Class ToggleMinimizationButton
        Inherits Button

        Public Property ScreenTipHeader As Object

        Public Shared ReadOnly ScreenTipOpeningEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ScreenTipOpening",
            RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ToggleMinimizationButton))

        Public Custom Event ScreenTipOpening As RoutedEventHandler
            AddHandler(value As RoutedEventHandler)
                [AddHandler](ScreenTipOpeningEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedEventHandler)
                [RemoveHandler](ScreenTipOpeningEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event
    End Class

    Public Class CheckBox
        Inherits System.Windows.Controls.Control

        Public Shared ReadOnly IsCheckedProperty As DependencyProperty =
            DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(CheckBox), New PropertyMetadata(False))

        ''' <summary>
        ''' IsChecked changes only when code sets it, because this stub has no click handling and
        ''' never raises Click. The Actipro ribbon check box, in contrast, toggles IsChecked when
        ''' clicked.
        ''' </summary>
        Public Property IsChecked As Boolean
            Get
                Return CBool(GetValue(IsCheckedProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Click",
            RoutingStrategy.Bubble, GetType(EventHandler(Of ExecuteRoutedEventArgs)), GetType(CheckBox))

        Public Custom Event Click As EventHandler(Of ExecuteRoutedEventArgs)
            AddHandler(value As EventHandler(Of ExecuteRoutedEventArgs))
                [AddHandler](ClickEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of ExecuteRoutedEventArgs))
                [RemoveHandler](ClickEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As ExecuteRoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event
    End Class

    Public Class ComboBox
        Inherits System.Windows.Controls.ComboBox
    End Class

    Public Class TextBox
        Inherits System.Windows.Controls.TextBox

        ' The command the control sends (the real control is an ICommandSource).
        Public Shared ReadOnly CommandProperty As DependencyProperty = System.Windows.Controls.Primitives.ButtonBase.CommandProperty.AddOwner(GetType(TextBox))

        Public Property Command As System.Windows.Input.ICommand
            Get
                Return CType(GetValue(CommandProperty), System.Windows.Input.ICommand)
            End Get
            Set(value As System.Windows.Input.ICommand)
                SetValue(CommandProperty, value)
            End Set
        End Property
    End Class

    ''' <summary>A button with a popup; its XAML content is the popup content. Opening and closing raise PopupOpened and PopupClosed.</summary>
    <ContentProperty("PopupContent")>
    Public Class PopupButton
        Inherits System.Windows.Controls.Control

        ' The command the control sends (the real control is an ICommandSource).
        Public Shared ReadOnly CommandProperty As DependencyProperty = System.Windows.Controls.Primitives.ButtonBase.CommandProperty.AddOwner(GetType(PopupButton))

        Public Property Command As System.Windows.Input.ICommand
            Get
                Return CType(GetValue(CommandProperty), System.Windows.Input.ICommand)
            End Get
            Set(value As System.Windows.Input.ICommand)
                SetValue(CommandProperty, value)
            End Set
        End Property

        Public Shared ReadOnly PopupContentProperty As DependencyProperty =
            DependencyProperty.Register("PopupContent", GetType(Object), GetType(PopupButton))

        Public Property PopupContent As Object
            Get
                Return GetValue(PopupContentProperty)
            End Get
            Set(value As Object)
                SetValue(PopupContentProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ImageSourceSmallProperty As DependencyProperty =
            DependencyProperty.Register("ImageSourceSmall", GetType(ImageSource), GetType(PopupButton))

        Public Property ImageSourceSmall As ImageSource
            Get
                Return CType(GetValue(ImageSourceSmallProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(ImageSourceSmallProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsPopupOpenProperty As DependencyProperty =
            DependencyProperty.Register("IsPopupOpen", GetType(Boolean), GetType(PopupButton), New PropertyMetadata(False, AddressOf OnIsPopupOpenChanged))

        ''' <summary>
        ''' The popup opens and closes only when code sets IsPopupOpen, and PopupContent is never
        ''' shown. The Actipro popup button, in contrast, opens its popup with that content when the
        ''' user clicks it.
        ''' </summary>
        Public Property IsPopupOpen As Boolean
            Get
                Return CBool(GetValue(IsPopupOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsPopupOpenProperty, value)
            End Set
        End Property

        Private Shared Sub OnIsPopupOpenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, PopupButton).RaiseEvent(New RoutedEventArgs(If(CBool(e.NewValue), PopupOpenedEvent, PopupClosedEvent)))
        End Sub

        Public Shared ReadOnly PopupOpenedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("PopupOpened",
            RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(PopupButton))

        Public Custom Event PopupOpened As RoutedEventHandler
            AddHandler(value As RoutedEventHandler)
                [AddHandler](PopupOpenedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedEventHandler)
                [RemoveHandler](PopupOpenedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Shared ReadOnly PopupClosedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("PopupClosed",
            RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(PopupButton))

        Public Custom Event PopupClosed As RoutedEventHandler
            AddHandler(value As RoutedEventHandler)
                [AddHandler](PopupClosedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedEventHandler)
                [RemoveHandler](PopupClosedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event
    End Class

    Public Class SplitButton
        Inherits PopupButton
    End Class

    Public Class GalleryItem
        Inherits System.Windows.Controls.ContentControl

        Public Shared ReadOnly ScreenTipHeaderProperty As DependencyProperty =
            DependencyProperty.Register("ScreenTipHeader", GetType(Object), GetType(GalleryItem))
    End Class

    ''' <summary>A gallery of items in a popup. Items are grouped by the attached Category.</summary>
    Public Class PopupGallery
        Inherits System.Windows.Controls.ItemsControl

        Public Shared ReadOnly CategoryProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Category", GetType(String), GetType(PopupGallery))

        Public Property ActiveItem As Object

        Public Shared ReadOnly SelectedItemProperty As DependencyProperty =
            DependencyProperty.Register("SelectedItem", GetType(Object), GetType(PopupGallery), New PropertyMetadata(Nothing, AddressOf OnSelectedItemChanged))

        Public Property SelectedItem As Object
            Get
                Return GetValue(SelectedItemProperty)
            End Get
            Set(value As Object)
                SetValue(SelectedItemProperty, value)
            End Set
        End Property

        Private Shared Sub OnSelectedItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, PopupGallery).RaiseEvent(New ObjectPropertyChangedRoutedEventArgs(SelectedItemChangedEvent, e.OldValue, e.NewValue))
        End Sub

        Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedItemChanged",
            RoutingStrategy.Bubble, GetType(EventHandler(Of ObjectPropertyChangedRoutedEventArgs)), GetType(PopupGallery))

        Public Custom Event SelectedItemChanged As EventHandler(Of ObjectPropertyChangedRoutedEventArgs)
            AddHandler(value As EventHandler(Of ObjectPropertyChangedRoutedEventArgs))
                [AddHandler](SelectedItemChangedEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of ObjectPropertyChangedRoutedEventArgs))
                [RemoveHandler](SelectedItemChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As ObjectPropertyChangedRoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Shared ReadOnly ItemClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ItemClick",
            RoutingStrategy.Bubble, GetType(EventHandler(Of ObjectItemRoutedEventArgs)), GetType(PopupGallery))

        Public Custom Event ItemClick As EventHandler(Of ObjectItemRoutedEventArgs)
            AddHandler(value As EventHandler(Of ObjectItemRoutedEventArgs))
                [AddHandler](ItemClickEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of ObjectItemRoutedEventArgs))
                [RemoveHandler](ItemClickEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As ObjectItemRoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Shared ReadOnly PreviewClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("PreviewClick",
            RoutingStrategy.Tunnel, GetType(EventHandler(Of ExecuteRoutedEventArgs)), GetType(PopupGallery))

        Public Custom Event PreviewClick As EventHandler(Of ExecuteRoutedEventArgs)
            AddHandler(value As EventHandler(Of ExecuteRoutedEventArgs))
                [AddHandler](PreviewClickEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of ExecuteRoutedEventArgs))
                [RemoveHandler](PreviewClickEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As ExecuteRoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event
    End Class

    Public Class ColorPickerGallery
        Inherits PopupGallery
    End Class

End Namespace
