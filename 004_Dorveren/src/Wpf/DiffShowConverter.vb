' Decides whether a comparison result should show its diff: it returns True only for a ResultDiff
' of one of the two "with diff" types whose CompareDiffs hold at least one Equal segment. Every
' other value, type or exception gives False.
Imports System.Windows
Imports System.Linq
Imports System.Windows.Data
Imports System.Globalization

Imports Dorveren.Differencing

Namespace Wpf

    Friend Class DiffShowConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf (value) Is ResultDiff Then
                Try
                    Dim rez As ResultDiff = DirectCast(value, ResultDiff)
                    Dim typ As ResultType = rez.Type

                    Select Case typ
                        Case ResultType.SiblingNotEqualWithDiff, ResultType.ChildNotEqualWithDiff
                            Dim diffs() As Diff = rez.CompareDiffs
                            ' For example, [Equal "a", Delete "b"] gives True, while [Delete "x",
                            ' Insert "y"] gives False because nothing is shared.
                            Return (From d In diffs Where d.Type = Operation.Equal).Any
                        Case Else
                    End Select
                Catch ex As Exception
                End Try
            End If
            Return False
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Conversion is one-way only.
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
