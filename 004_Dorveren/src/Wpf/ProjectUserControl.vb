' Supplies the WPF pieces behind the project window: selectors that choose templates and styles
' for result groups and diff rows, validation rules for key, answer and node input, and the value
' converters its bindings use. The ProjectWindow part takes its data context from the shared
' My.Globals.sy object. It sizes the chrome's resize borders from the saved dock position and
' applies a language-specific font once in the constructor, then again on each UI culture change.
' Each validation rule tests its conditions in a fixed order and returns the first failure. Three
' converters are markup extensions that hand XAML one cached instance each.
Imports Dorveren.Licensing

Imports Microsoft.Office.Core
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Forms.Integration
Imports System.Windows.Markup
Imports System.Windows.Media.Animation

Namespace Wpf
''' <summary>
''' Picks a template by the runtime type of the bound item. IResult is tested before ResultGroup, so
''' an object that is both gets ItemTemplate. A null item yields no template, and any other type
''' throws.
''' </summary>
Friend Class TemplateSelector
    Inherits DataTemplateSelector

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Select Case True
            Case item Is Nothing : Return Nothing
            Case TypeOf (item) Is IResult : Return ItemTemplate
            Case TypeOf (item) Is ResultGroup : Return GroupTemplate
            Case Else
                Throw New NotImplementedException()
        End Select
    End Function



    Public Property GroupTemplate As New DataTemplate()
    Public Property ItemTemplate As New DataTemplate()
End Class

''' <summary>
''' Gives a row-details template only to ResultDiff items of type DifferentContent. Every other
''' item, including null, gets an empty template rather than Nothing.
''' </summary>
Friend Class RowTemplateSelector
    Inherits DataTemplateSelector

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate

        Select Case True
            Case item Is Nothing : Return NullTemplate
            Case TypeOf (item) Is ResultDiff
                Select Case CType(item, ResultDiff).Type
                    Case ResultType.DifferentContent : Return ItemTemplate
                    Case Else : Return NullTemplate
                End Select
            Case Else : Return NullTemplate
        End Select

    End Function

    Private ReadOnly Property NullTemplate As New DataTemplate()
    ''' <summary>
    ''' Has no default, so DifferentContent rows get Nothing until XAML assigns this.
    ''' </summary>
    Public Property ItemTemplate As DataTemplate

End Class

''' <summary>
''' Styles groups and DifferentContent diffs. Any other ResultDiff type falls out of the inner
''' Select and reaches the final Return Nothing, as do null and unknown types.
''' </summary>
Friend Class RowStyleSelector
    Inherits StyleSelector

    Public Overrides Function SelectStyle(item As Object, container As DependencyObject) As Style
        Select Case True
            Case item Is Nothing : Return Nothing
            Case TypeOf (item) Is ResultDiff
                Select Case CType(item, ResultDiff).Type

                    Case ResultType.DifferentContent : Return ItemStyle

                End Select

            Case TypeOf (item) Is ResultGroup : Return GroupStyle
        End Select

        Return Nothing
    End Function

    Public Property GroupStyle As New Style()
    Public Property ItemStyle As New Style()

End Class

Partial Friend Class ProjectWindow

    ''' <summary>
    ''' Returns the native window handle, which stays IntPtr.Zero until the window's native source
    ''' exists. The Loaded handler reads it after that point.
    ''' </summary>
    Public ReadOnly Property Handle As IntPtr

        Get
            If wih.Handle = IntPtr.Zero Then
            End If
            Return wih.Handle
        End Get

    End Property

    Private ReadOnly wih As New System.Windows.Interop.WindowInteropHelper(Me)

    ''' <summary>
    ''' Builds the window's bounds from its current position and size, in device-independent units.
    ''' </summary>
    Public ReadOnly Property Rect As Rect

        Get
            Return New Rect(Left, Top, Width, Height)

        End Get

    End Property

    ''' <summary>
    ''' The initial call to OnUICultureChanged applies the font for the culture already active. The
    ''' AddHandler that follows keeps it current, and it must come after InitializeComponent so the
    ''' font assignments reach the loaded content.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        DataContext = My.Globals.sy

        With ActiproSoftware.Windows.Themes.WindowChrome.GetChrome(Me)

            ' The WindowChrome's glass thickness specifies the thickness of the glass effect when enabled

            .GlassThickness = New Thickness(0, 60, 0, 0)

            ' The WindowChrome's icon margin property specifies the amount of space surrounding the icon placed in the caption area.
            .IconMargin = New Thickness(6, 0, 6, 0)

        End With

        ' Applies resize borders for the dock position saved in settings. Other code can call
        ' SetResizeBorders again when the pane is redocked.
        SetResizeBorders(My.Settings.FormDockPosition)


        ' FontFamilyを設定
        OnUICultureChanged(Nothing, EventArgs.Empty)

        ' イベントにバインド
        AddHandler Localization.CultureManager.UICultureChanged, AddressOf OnUICultureChanged



    End Sub

    ''' <summary>
    ''' Makes the border thickest on the side that can be dragged. Docked left gives a 3-unit right
    ''' edge, docked right gives a 3-unit left edge, and floating gives 3 on all sides. For top,
    ''' bottom or none, the current thickness is left unchanged.
    ''' </summary>
    Public Sub SetResizeBorders(dock As MsoCTPDockPosition)
        With ActiproSoftware.Windows.Themes.WindowChrome.GetChrome(Me)

            Select Case dock

                Case MsoCTPDockPosition.msoCTPDockPositionLeft
                    ' The WindowChrome's resize border thickness property specifies the amount of space surrounding the edges of the window.
                    .ResizeBorderThickness = New Thickness(1, 1, 3, 1)

                Case MsoCTPDockPosition.msoCTPDockPositionRight
                    ' The WindowChrome's resize border thickness property specifies the amount of space surrounding the edges of the window.
                    .ResizeBorderThickness = New Thickness(3, 1, 1, 1)

                Case MsoCTPDockPosition.msoCTPDockPositionFloating
                    ' The WindowChrome's resize border thickness property specifies the amount of space surrounding the edges of the window.
                    .ResizeBorderThickness = New Thickness(3, 3, 3, 3)

                'No Case msoCTPDockPositionTop, msoCTPDockPositionBottom, msoCTPDockPositionNone

            End Select

        End With

    End Sub

    ''' <summary>
    ''' Matches on the two-letter language code only, so every Japanese culture gets the 10.5-point
    ''' font and every other culture gets 12. The sender and args are ignored, which is why the
    ''' constructor can pass Nothing.
    ''' </summary>
    Private Sub OnUICultureChanged(sender As Object, e As EventArgs)
        If My.Application.UICulture.TwoLetterISOLanguageName = "ja" Then
            FontFamily = New System.Windows.Media.FontFamily("Meiryo UI")
            FontSize = 10.5

        Else
            FontFamily = New System.Windows.Media.FontFamily("Segoe UI")
            FontSize = 12
        End If

    End Sub

    ''' <summary>
    ''' Runs at Loaded because the native handle exists by then. A call in the constructor would
    ''' pass a zero handle.
    ''' </summary>
    Private Sub ProjectWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Win 11にてWindowを角丸解除して四角にする
        NativeMethods.DwmSquareCorners(Me.Handle, True, "ProjectWindow_Loaded")

    End Sub

End Class

''' <summary>
''' Validates a product key. Hyphens are removed and surrounding spaces trimmed before checking, so
''' "ABCDE-FGHIJ-KLMNO-PQRST-U" counts as 21 characters.
''' </summary>
Friend Class KeyValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim valid As Boolean = False
        Dim message As String = ""


        ' Check if value is nothing and if it contains only characters A-Z and 2-7.
        Dim input As String = TryCast(value, String).Replace("-", Nothing).Trim
        ' Checks run in order: empty, then characters, then length. A key with a bad character
        ' reports the character rule even if its length is also wrong.
        If value Is Nothing OrElse TypeOf value IsNot String OrElse input.Length = 0 Then
            message = My.Resources.Validation_Required

        ElseIf Not input.All(Function(c) Allowed.Contains(c)) Then
            ' The allowed-character message ends with "-" to show that hyphens are accepted, since
            ' they are stripped before the check.
            message = My.Resources.Validation_Allowed + ": " + Allowed + "-"

        ElseIf input.Length <> 21 Then
            message = My.Resources.Validation_KeyLength

        Else
            valid = True
            message = "OK"

        End If

        Return New ValidationResult(valid, message)
    End Function

    ' http://stackoverflow.com/questions/641361/base32-decoding
    Private Const Allowed As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"


End Class

''' <summary>
''' Validates an answer. An empty string is caught before the regex, so it reports "required" rather
''' than "allowed characters".
''' </summary>
Friend Class AnswerValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim valid As Boolean = False
        Dim message As String = ""

        Select Case True

            Case value Is Nothing OrElse TypeOf value IsNot String
                message = My.Resources.Validation_Invalid

            Case DirectCast(value, String).Length = 0
                message = My.Resources.Validation_Required

            Case Not Regex.IsMatch(CStr(value), "^[A-Za-z0-9]+$")
                message = My.Resources.Validation_Allowed + ": A-Z & 0-9"

            ' The length check comes last, after the character test. "ab1" passes the regex and
            ' then fails here, while "abc12" is valid.
            Case DirectCast(value, String).Length < 5
                message = My.Resources.Validation_AnswerLength

            Case Else
                valid = True
                message = "OK"

        End Select
        Return New ValidationResult(valid, message)
    End Function

End Class

''' <summary>
''' Validates a whole NodeItem through its BindingGroup, reading the first item in the group as the
''' node being edited.
''' </summary>
Friend Class NodeValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim it = CType(CType(value, BindingGroup).Items(0), NodeItem)

        ' 入力必須
        If String.IsNullOrEmpty(it.NodeID) Then
            Return New ValidationResult(False, My.Resources.Validation_Required)
        End If

        ' 1つのみ
        If My.Globals.sy.License.View.Nodes.Where(Function(e As NodeItem) e.NodeID.Equals(it.NodeID, StringComparison.InvariantCultureIgnoreCase)).Count > 1 Then
            Return New ValidationResult(False, My.Resources.Validation_NodeUnique)
        End If

        Return ValidationResult.ValidResult

    End Function
End Class

#Disable Warning IDE1006
''' <summary>
''' Multiplies the bound value by the converter parameter, so a value of 200 with parameter 0.5
''' gives 100.
''' </summary>
Friend Class PercentageConverter
    Inherits MarkupExtension
    Implements IValueConverter

#Enable Warning IDE1006

    Private Shared _instance As PercentageConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return System.Convert.ToDouble(value) * System.Convert.ToDouble(parameter)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Every XAML use shares one instance. It is created on first request and stored in _instance
    ''' through InlineAssignHelper.
    ''' </summary>
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return If(_instance, (InlineAssignHelper(_instance, New PercentageConverter())))
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
End Class

''' <summary>
''' Adds the parameter to the value and clamps the result at zero. A value of 5 with parameter -20
''' gives 0 instead of -15.
''' </summary>
Friend Class AddConverter
    Inherits MarkupExtension
    Implements IValueConverter

    Private Shared _instance As AddConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Math.Max(0, System.Convert.ToDouble(value) + System.Convert.ToDouble(parameter))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return If(_instance, (InlineAssignHelper(_instance, New AddConverter())))
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
End Class

''' <summary>
''' Treats the parameter as a resource key and looks it up in the resource culture. When the bound
''' value is True, the text is upper-cased using the current culture's rules.
''' </summary>
Friend Class UpperCaseConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim local = My.Resources.ResourceManager.GetString(CStr(parameter), My.Resources.Culture)
        Return If(CBool(value), local.ToUpper(), local)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

''' <summary>
''' Upper-cases the text in both directions with invariant rules, so typed input is stored in upper
''' case. Null becomes an empty string.
''' </summary>
Friend Class UpperCaseTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            Return CStr(value).ToUpperInvariant()
        End If

        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value IsNot Nothing Then
            Return CStr(value).ToUpperInvariant()
        End If

        Return String.Empty
    End Function

End Class

''' <summary>
''' Passes a Boolean through, or inverts it when Reversed is set. For example, True with Reversed
''' set gives False, because True = Not True is False. ConvertBack applies the same mapping.
''' </summary>
Friend Class BooleanConverter
    Implements IValueConverter

    Public Property Reversed As Boolean

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return CBool(value) = Not Me.Reversed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return If(Me.Reversed, Not CBool(value), CBool(value))

    End Function
End Class

''' <summary>
''' CBool turns any nonzero number into True and zero into False. ConvertBack returns a Boolean
''' rather than a number.
''' </summary>
Friend Class NumToBoolConverter
    Inherits MarkupExtension
    Implements IValueConverter

    Private Shared _instance As NumToBoolConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return CBool(value)

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return CBool(value)

    End Function

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return If(_instance, (InlineAssignHelper(_instance, New NumToBoolConverter())))
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
End Class

''' <summary>
''' Expander内のListBoxの高さ調整用
''' </summary>
Friend Class SumConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Adds every Double in values and ignores other entries, then adds the parameter parsed with
    ''' the invariant culture, treating a missing parameter as "0". For example, {120.0, 40.0,
    ''' unset} with "10" gives 170. Any exception, such as an unparsable parameter, returns a
    ''' fallback height of 300.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            Return values.Where(Function(v) TypeOf (v) Is Double).Cast(Of Double).Sum + Double.Parse(CStr(If(parameter, "0")), CultureInfo.InvariantCulture)

        Catch ex As Exception
            Return 300.0
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

End Namespace
