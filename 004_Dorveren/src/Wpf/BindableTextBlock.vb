' A TextBlock whose content can be data-bound through the InlineList dependency property, which
' the plain Inlines collection does not support. Each change of the property rebuilds the block's
' inlines from the new sequence. If reading the control or the value fails, the collected error
' text is shown as a single Run instead.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Namespace Wpf

    Friend Class BindableTextBlock
        Inherits TextBlock

        ' InlineList Property
        Public Shared ReadOnly InlineListProperty As DependencyProperty = _
            DependencyProperty.Register("InlineList", GetType(IEnumerable(Of Inline)), GetType(BindableTextBlock), _
                New UIPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnInlineListPropertyChanged)))

        ''' <summary>
        ''' Gets or sets the IEnumerable(Of Inline) for a BindableTexBlock.
        ''' </summary>
        Public Property InlineList() As IEnumerable(Of Inline)
            Get
                Return DirectCast(Me.GetValue(InlineListProperty), IEnumerable(Of Inline))
            End Get
            Set(ByVal value As IEnumerable(Of Inline))
                Me.SetValue(InlineListProperty, value)
            End Set
        End Property

        ' PropertyChanged CallBack
        Private Shared Sub OnInlineListPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            Dim lngTgt As InlineCollection = Nothing
            Dim strErr As String = String.Empty
            Dim lngBind As IEnumerable(Of Inline) = Nothing

            Try
                ' Clearing runs first, so setting InlineList to Nothing leaves the block empty.
                lngTgt = (DirectCast(sender, BindableTextBlock)).Inlines
                lngTgt.Clear()
            Catch ex As Exception
                strErr &= "ctrl:exception:" & ex.Message
            End Try

            Try
                ' A value that is not an IEnumerable(Of Inline) fails the cast, and its message
                ' goes into strErr.
                If e.NewValue IsNot Nothing Then lngBind = DirectCast(e.NewValue, IEnumerable(Of Inline))
            Catch ex As Exception
                strErr &= "data:exception:" & ex.Message
            End Try

            Try
                If lngTgt IsNot Nothing AndAlso lngBind IsNot Nothing Then
                    lngTgt.AddRange(lngBind)
                ElseIf lngTgt IsNot Nothing AndAlso Not String.IsNullOrEmpty(strErr) Then
                    lngTgt.Add(New Run(strErr))
                End If
            Catch ex As Exception

            End Try

        End Sub

    End Class

End Namespace
