' Stand-in for the outside assembly Microsoft.Office.Tools (VSTO custom task panes), which can't be
' had here: only the members Dorveren calls. A pane holds its control and title and reports changes
' of Visible; no window is shown.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Microsoft.Office.Tools

    Public Class CustomTaskPaneCollection
        Implements ISupportInitialize, IDisposable

        Private ReadOnly panes As New List(Of CustomTaskPane)

        Public ReadOnly Property Count As Integer
            Get
                Return panes.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As CustomTaskPane
            Get
                Return panes(index)
            End Get
        End Property

        Public Function Add(control As UserControl, title As String) As CustomTaskPane
            Dim pane As New CustomTaskPane(control, title)
            panes.Add(pane)
            Return pane
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each pane In panes
                pane.Dispose()
            Next
            panes.Clear()
        End Sub
    End Class

    Partial Public Class CustomTaskPane
        Implements IDisposable

        Friend Sub New(control As UserControl, title As String)
            Me.Control = control
            Me.Title = title
        End Sub

        Public ReadOnly Property Control As UserControl
        Public ReadOnly Property Title As String
        ''' <summary>
        ''' Width and Height are plain stored numbers in this stub, unchecked against DockPosition,
        ''' unlike VSTO, which throws when Width is set on a pane docked top or bottom, or Height on
        ''' one docked left or right.
        ''' </summary>
        Public Property Width As Integer
        Public Property Height As Integer

        Private _visible As Boolean

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If value = _visible Then Return
                _visible = value
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Event VisibleChanged As EventHandler

        Public Sub Dispose() Implements IDisposable.Dispose
            Control?.Dispose()
        End Sub
    End Class

End Namespace
