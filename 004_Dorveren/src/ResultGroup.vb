' Bindable header for one group of comparison results in a ResultsView. It holds the group number
' and item count and labels the group by the view's result type and grouping. Expanding or
' collapsing the group goes through the view.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class ResultGroup : Inherits ObservableBase

    Private ReadOnly view As ResultsView
    Private _IsExpanded As Boolean
    Private _Grp As Integer
    Private _ItemCount As Integer

    Public Sub New(ByVal vw As ResultsView, ByVal grp As Integer, ByVal cnt As Integer)
        view = vw
        _Grp = grp
        _ItemCount = cnt
    End Sub

    ReadOnly Property Grp() As Integer
        Get
            Return _Grp
        End Get
    End Property

    ReadOnly Property Seq() As Int64
        Get
            ' Puts the group number in the upper 32 bits, e.g. group 3 gives 3 × 4294967296 =
            ' 12884901888.
            Return CType(_Grp, Int64) << 32
        End Get
    End Property

    ReadOnly Property ItemCount() As Integer
        Get
            Return _ItemCount
        End Get
    End Property

    ReadOnly Property GrpDescription As String
        Get
            Select Case view.Type
                Case ResultType.DifferentName
                    ' For name differences, group 0 is labelled as the worksheet name and any
                    ' other group as the workbook name.
                    Return If(Grp = 0, My.Resources.obj_WorksheetName, My.Resources.obj_WorkbookName)
                Case Else
                    Select Case view.Grouping
                        Case ResultsViewGrouping.GroupByRow
                            Return $"{Grp}"
                        Case ResultsViewGrouping.GroupByCol
                            Return ColumnLetter(Grp)
                    End Select
            End Select
            ' Nothing for any grouping other than by row or column.
            Return Nothing
        End Get
    End Property

    ReadOnly Property CntDescription As String
        Get
            Return $"({ItemCount}x)"
        End Get
    End Property

    Public Property IsExpanded() As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change raises the notification and calls the view, so setting the same
            ' value again does nothing.
            If _IsExpanded <> value Then
                _IsExpanded = value
                OnPropertyChanged("IsExpanded")
                If _IsExpanded = True Then
                    view.Expand(_Grp)
                Else
                    view.Collapse(_Grp)
                End If
            End If
        End Set
    End Property

    Friend Function FirstResultInGroup() As IResult
        Return view.FirstInGroup(_Grp)
    End Function

    Public Overrides Function ToString() As String
        Return $"Grp{Grp} Cnt{ItemCount} IsExpanded{IsExpanded}"
    End Function

End Class 'ResultGroup
