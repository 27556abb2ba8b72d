' Turns an array of Diff into a list of WPF inlines for binding to an IEnumerable(Of Inline)
' property such as BindableTextBlock.InlineList. Equal text is plain, deleted text is bold on
' light blue and inserted text is bold on yellow-green. Any other value or target type yields an
' empty list, and exceptions become a Run holding their message.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Collections.Generic

Imports Dorveren.Differencing

Namespace Wpf
    Friend Class Diff2InlineConverter
        Implements IValueConverter

        ''' <summary>
        ''' The blue brush is parsed from its hex string once and shared by all instances.
        ''' </summary>
        Private Shared brsDel As SolidColorBrush = DirectCast(New BrushConverter().ConvertFrom("#23bef7"), SolidColorBrush)
        Private Shared brsIns As SolidColorBrush = Brushes.YellowGreen

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type,
                                ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo
                                ) As Object Implements IValueConverter.Convert

            Dim inl As New List(Of Inline)

            Try
                ' Needs the exact Diff() array type; a Nothing value makes GetType throw, which
                ' ends up as the exception Run.
                If value.GetType Is GetType(Diff()) AndAlso targetType Is GetType(IEnumerable(Of Inline)) Then

                    Dim dff() As Diff = CType(value, Diff())
                    ' Exactly one Delete followed by one Insert means a plain replacement; a space
                    ' goes after the first run, so [Delete "ab", Insert "cd"] renders "ab", " ",
                    ' "cd" and the two highlights do not touch.
                    Dim chk1 As Boolean =
                        dff.Length = 2 AndAlso dff(0).Type = Operation.Delete AndAlso
                            dff(1).Type = Operation.Insert
                    ' A single Equal segment means the texts match, so the two resource notes are
                    ' added below it on separate lines.
                    Dim chk2 As Boolean =
                        dff.Length = 1 AndAlso dff(0).Type = Operation.Equal

                    For Each dif As Diff In dff
                        With dif
                            Select Case .Type
                                Case Operation.Equal : inl.Add(New Run(.Text))
                                Case Operation.Delete : inl.Add(New Run(.Text) With {.Background = brsDel, .FontWeight = FontWeights.Bold})
                                Case Operation.Insert : inl.Add(New Run(.Text) With {.Background = brsIns, .FontWeight = FontWeights.Bold})
                                Case Else
                            End Select
                            If chk1 Then

                                ' Resetting the flag limits the separator to the first run only.
                                chk1 = False : inl.Add(New Run(" "))
                            End If
                        End With
                    Next

                    If chk2 Then
                        inl.Add(New LineBreak)
                        inl.Add(New Run(My.Resources.ResultsDiffNote))
                        inl.Add(New LineBreak)
                        inl.Add(New Run(My.Resources.ResultsDiffNoteRefs))
                    End If

                End If
            Catch ex As Exception
                inl.Add(New Run("exception:" & ex.Message))
            End Try
            Return inl
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type,
                                    ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo
                                    ) As Object Implements IValueConverter.ConvertBack
            ' Conversion is one-way only.
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
