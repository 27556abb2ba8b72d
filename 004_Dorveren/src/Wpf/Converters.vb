' These are WPF binding converters. The multi-value converters multiply two values or decide when
' a text box or combo-box hint is visible, based on focus, edit mode and selection index. The
' single-value converters use a boolean or enum to pick a resource string or one of two images, or
' return a grayed copy of an image. The keys and images are set as properties, usually from XAML,
' before any conversion runs. ImageDimmer keeps a grayed copy from its first disabled conversion
' and reuses it afterwards.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media


Namespace Wpf
''' <summary>
''' This class returns the product of the values as the value.
''' </summary>
Friend Class BusOffsetConverter
    Implements IMultiValueConverter

#Region "Public Methods"

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' The values are multiplied through late binding, so their types are resolved at run time.
        ' For example, 2 and 15.5 give 31. Any values after the second are ignored.
        Return values(0) * values(1)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

#End Region

End Class


Friend Class TextBoxConverter
    Implements IMultiValueConverter

#Region "Public Methods"

    ''' <summary>
    ''' Converts the values to a Visibility
    ''' </summary>
    ''' <param name="values">This must be length 2 and consist of bool values for HasFocus, InEditMode respectively</param>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Only an array of exactly two booleans is examined; any other input skips to the Visible
        ' result.
        If values IsNot Nothing AndAlso values.Length = 2 AndAlso TypeOf values(0) Is Boolean AndAlso TypeOf values(1) Is Boolean Then
            Try
                Dim hasFocus As Boolean = CBool(values(0))
                ' The result is Visible only when the control is focused and not in edit mode. For
                ' example, (True, False) gives Visible, while (False, False) and (True, True) give
                ' Collapsed.
                If CBool(values(1)) OrElse Not hasFocus Then Return Visibility.Collapsed
            Catch
            End Try
        End If

        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function

#End Region

End Class


Friend Class ComboBoxHintConverter
    Implements IMultiValueConverter

#Region "Public Methods"

    ''' <summary>
    ''' Converts the values to a Visibility
    ''' </summary>
    ''' <param name="values">This must be length 2 or 3 and consist of bool and integer values respectively 
    ''' for IsFocused and SelectedIndex in the first slot, and SelectedIndex/InEditMode in the second slot.
    ''' In the case of the filter, the third slot is for SelectedIndex from where the filter value is derived.</param>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' A failed cast or a too-short array raises an exception here, which is swallowed, and the
        ' result falls through to Visible.
        Try
            ' The hint stays visible only when the control is unfocused and nothing is selected.
            ' If a third value is present, it must also not be -1. For example, (False, -1, 2)
            ' gives Visible, while (False, -1, -1) and (False, 0) give Collapsed.
            If CBool(values(0)) Then Return Visibility.Collapsed
            If CInt(values(1)) > -1 Then Return Visibility.Collapsed
            If values.Length > 2 AndAlso CInt(values(2)) = -1 Then Return Visibility.Collapsed
        Catch
        End Try

        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

#End Region

End Class


''' <summary>
''' Provides a technique for selecting a value based on input
''' </summary>
Friend Class TextSelector
    Implements IValueConverter

    ''' <summary>
    ''' Key0 is the resource key used when the bound value is False, and Key1 when it is True.
    ''' </summary>
    Public Property Key0 As String
    Public Property Key1 As String
    Public Property UseLicenseResource As Boolean

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim rm = If(UseLicenseResource, My.Resources.Resources.ResourceManager, My.Resources.Resources.ResourceManager)
        ' A null value converts to False, so Key0 is used. The lookup uses the resource culture,
        ' not the binding's culture argument.
        Return rm.GetString(If(CBool(value), Key1, Key0), My.Resources.Resources.Culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class


''' <summary>
''' Provides a technique for selecting a image based on input
''' </summary>
Friend Class ImageSelector
    Implements IValueConverter

    ''' <summary>
    ''' Image0 is returned for a false or zero input, and Image1 for a true or positive one.
    ''' </summary>
    Public Property Image0() As DrawingImage
    Public Property Image1() As DrawingImage

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' b starts as False, so null or any type other than Boolean or Enum selects Image0.
        Dim b As Boolean
        If TypeOf value Is Boolean Then
            b = CBool(value)
        ElseIf TypeOf value Is [Enum] Then
            ' For a Flags enum that defines a member with value 1, only the lowest bit counts. For
            ' example, 3 selects Image1 and 2 selects Image0. Any other enum selects Image1 when
            ' its value is above zero.
            If Attribute.IsDefined(value.GetType, GetType(FlagsAttribute)) AndAlso [Enum].IsDefined(value.GetType, 1) Then
                b = (value And 1) > 0
            Else
                b = value > 0
            End If
        End If

        If Not b Then Return Image0
        Return Image1
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class


''' <summary>
''' Provides a technique for graying an image based on input
''' </summary>
Friend Class ImageDimmer
    Implements IValueConverter

    Public Property Image() As DrawingImage
    ''' <summary>
    ''' This holds the grayed copy of Image, built on the first disabled conversion and reused
    ''' afterwards.
    ''' </summary>
    Dim Grayed As DrawingImage

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim enabled As Boolean
        If TypeOf value Is Boolean Then
            enabled = CBool(value)
        ElseIf TypeOf value Is [Enum] Then
            If Attribute.IsDefined(value.GetType, GetType(FlagsAttribute)) Then
                ' Unlike ImageSelector, a Flags enum is tested on its lowest bit even when no
                ' member has value 1.
                enabled = CInt(value And 1) <> 0
            Else
                enabled = value > 0
            End If
        End If

        If enabled Then Return Image
        ' The gray copy is built only once. If Image is Nothing, Grayed stays Nothing and that is
        ' what is returned.
        If Grayed Is Nothing And Image IsNot Nothing Then
            ' CloneCurrentValue gives a modifiable copy, so recoloring it leaves the bound Image
            ' unchanged.
            Grayed = Image.CloneCurrentValue()

            If TypeOf Grayed.Drawing Is GeometryDrawing Then
                Dim g = CType(Grayed.Drawing, GeometryDrawing)

                ' Only brushes that already exist are replaced, so unfilled or unstroked shapes
                ' stay that way.
                If g.Brush IsNot Nothing Then
                    g.Brush = Brushes.LightSlateGray
                End If

                If g.Pen IsNot Nothing AndAlso g.Pen.Brush IsNot Nothing Then
                    g.Pen.Brush = Brushes.LightSlateGray
                End If

            ElseIf TypeOf Grayed.Drawing Is DrawingGroup Then
                ' Only direct GeometryDrawing children are recolored; nested groups and other
                ' drawing types keep their colors.
                For Each g In CType(Grayed.Drawing, DrawingGroup).Children.OfType(Of GeometryDrawing)()
                    If g.Brush IsNot Nothing Then
                        g.Brush = Brushes.LightSlateGray
                    End If

                    If g.Pen IsNot Nothing AndAlso g.Pen.Brush IsNot Nothing Then
                        g.Pen.Brush = Brushes.LightSlateGray
                    End If
                Next
            End If
        End If
        Return Grayed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

End Namespace
