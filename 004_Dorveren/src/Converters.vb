Namespace Converters

    ''' <summary>
    ''' The enum captions of this assembly: "&lt;EnumType&gt;_&lt;Member&gt;" in My.Resources (Dorveren.Resources).
    ''' The lookup and the Shared ConvertToString live in Com.Converters.ResourceEnumConverterBase.
    ''' </summary>
    Public Class ResourceEnumConverterBase
        Inherits Com.Converters.ResourceEnumConverterBase

        Public Sub New(type As Type)
            MyBase.New(type)
        End Sub
    End Class

    Public Class ResourceEnumConverter
        Inherits ResourceEnumConverterBase

        Public Sub New(type As Type)
            MyBase.New(type)
        End Sub
    End Class

End Namespace
