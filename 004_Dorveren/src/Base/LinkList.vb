Namespace Base
''' <summary>
''' Ths class manages a collection of <see cref="Link">Links</see>
''' This object is the definitive user interface
''' for all aspects of managing mappings between two datasets.
''' </summary>
<DebuggerDisplay("Count:{Count}")>
<DebuggerTypeProxy(GetType(LinkList.DebugView))>
Friend Class LinkList
    Inherits List(Of Link)

    ''' <summary>
    ''' Debugger proxy: RootHidden shows the links directly under the list, and the hidden field
    ''' keeps the wrapped list out of view.
    ''' </summary>
    Friend Class DebugView
        <DebuggerBrowsable(DebuggerBrowsableState.Never)>
        Private ReadOnly lst As LinkList

        Public Sub New(ByVal lst As LinkList)
            Me.lst = lst
        End Sub

        <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
        Public ReadOnly Property Links() As Link()
            Get
                Return Me.lst.ToArray()
            End Get
        End Property

    End Class

#Region "Methods"
    ''' <summary>
    ''' Transform a list of <see cref="Line"/>s to the corresponding list of <see cref="Link"/>s
    ''' </summary>
    ''' <param name="lines">A collection of Lnies</param>
    ''' <returns>An enumeration of the corresponding <see cref="Link"/>s</returns>
    Private Shared Iterator Function LinesToLinks(ByVal lines As IEnumerable(Of Line)) As IEnumerable(Of Link)
        ' Only linked lines make links; each gives one Link per source item, with the target index
        ' moving in step: a Line at (2, 5) of length 3 gives (2,5), (3,6), (4,7).
        For Each ln As Line In lines.Where(Function(e) e.IsLinked())
            With ln
                For o As Integer = 0 To .len(0) - 1
                    Yield New Link(.pos(0) + o, .pos(1) + o)
                Next
            End With
        Next
    End Function

    ''' <summary>
    ''' Adds a <see cref="Link ">Lnk</see> object to the end of the LinkList. 
    ''' </summary>
    ''' <param name="src">Index</param>
    ''' <param name="tgt">Index</param>
    Public Overloads Sub Add(ByVal src As Integer, ByVal tgt As Integer)
        MyBase.Add(New Link(src, tgt))
    End Sub

#End Region   'Methods

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    Public Sub New(ByVal collection As IEnumerable(Of Link))
        Me.New()
        Me.AddRange((collection))
    End Sub

    Public Sub New(ByVal lines As IEnumerable(Of Line))
        Me.New()
        ' LinesToLinks is an iterator, so lines is only read here, during AddRange.
        Me.AddRange(LinesToLinks(lines))
    End Sub
#End Region   'Constructor

End Class
End Namespace
