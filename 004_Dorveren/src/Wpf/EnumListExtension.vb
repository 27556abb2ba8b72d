' A XAML markup extension that turns an enum type into a list for binding, either as the enum
' values themselves or as display strings. EnumType is checked when set, and ProvideValue reads it
' together with AsString. Nullable enums are unwrapped to their underlying type and get one extra
' leading entry. In string mode, a field's first DescriptionAttribute replaces its name.
Imports System.ComponentModel
Imports System.Windows.Markup

Namespace Wpf
Friend Class EnumListExtension
    Inherits MarkupExtension

    ''' <summary>
    ''' Holds either Nothing, an enum type, or a Nullable of an enum type; the setter rejects
    ''' anything else.
    ''' </summary>
    Private _enumType As System.Type
    Private _asString As Boolean

    Public Sub New()
    End Sub

    Public Sub New(enumType As Type)
        Me.EnumType = enumType
    End Sub

    Public Sub New(enumType As Type, asString As Boolean)
        Me.EnumType = enumType
        Me.AsString = asString
    End Sub

    Public Property EnumType As Type
        Get
            Return _enumType
        End Get
        Set(value As Type)
            ' Setting the same type again does nothing, and Nothing is accepted here so
            ' ProvideValue reports the missing type instead.
            If value Is _enumType Then Return
            If value IsNot Nothing Then
                ' Unwrapping first lets Nullable(Of SomeEnum) pass the enum check.
                Dim t = If(Nullable.GetUnderlyingType(value), value)
                If Not t.IsEnum Then
                    Throw New ArgumentException("Type must be for an Enum.")
                End If
            End If

            _enumType = value
        End Set
    End Property

    Public Property AsString As Boolean
        Get
            Return _asString
        End Get
        Set(value As Boolean)
            _asString = value
        End Set
    End Property

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        If _enumType Is Nothing Then
            Throw New InvalidOperationException("The EnumType must be specified.")
        End If

        Dim actualEnumType As Type = Nullable.GetUnderlyingType(_enumType)
        If actualEnumType Is Nothing Then
            actualEnumType = _enumType
        End If

        Dim enumValues As Array = [Enum].GetValues(actualEnumType)

        If _asString = False Then
            ' A plain enum returns GetValues unchanged; a nullable one gets an array one element
            ' longer, with the values copied from index 1.
            If actualEnumType Is _enumType Then
                Return enumValues
            End If
            Dim tempArray = Array.CreateInstance(actualEnumType, enumValues.Length + 1)
            enumValues.CopyTo(tempArray, 1)
            Return tempArray
        End If

        Dim stringValues = New List(Of String)()

        ' The leading Nothing entry stands for the null choice of a nullable enum, e.g.
        ' Nullable(Of E) with members A and B gives {Nothing, "A", "B"}.
        If actualEnumType IsNot _enumType Then
            stringValues.Add(Nothing)
        End If

        For Each enumValue In [Enum].GetValues(actualEnumType)
            Dim value As String = enumValue.ToString()
            ' GetField uses the ToString text as the member name.
            Dim fieldInfo = actualEnumType.GetField(value)
            Dim descriptionAttributes = TryCast(fieldInfo.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
            If descriptionAttributes IsNot Nothing AndAlso descriptionAttributes.Length > 0 Then
                value = descriptionAttributes(0).Description
            End If
            stringValues.Add(value)
        Next

        Return stringValues.ToArray
    End Function
End Class
End Namespace
