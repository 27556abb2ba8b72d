Namespace Base
Friend Class WideLink
    Inherits Link

#Region "Declarations"

    ''' <summary>
    ''' Holds the scaled value set by the constructors, not the raw hit count.
    ''' </summary>
    Friend ReadOnly hits As Integer
    Friend ReadOnly nulls As Integer
    Friend ReadOnly types As Integer

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Scales hits by 1000 with no null penalty, so numhits returns the same count that was passed
    ''' in.
    ''' </summary>
    Public Sub New(ByVal src As Integer, ByVal tgt As Integer, ByVal hits As Integer)
        MyBase.New(src, tgt)
        Me.hits = hits * 1000
        nulls = nulls
        types = types
    End Sub

    Public Sub New(ByVal src As Integer, ByVal tgt As Integer, ByVal hits As Integer, ByVal nulls As Integer, ByVal types As Integer)
        MyBase.New(src, tgt)
        ' Stored scaled so each null costs a tenth of a hit: 3 hits and 2 nulls give 3000 - 200 =
        ' 2800.
        Me.hits = hits * 1000 - nulls * 100
        Me.nulls = nulls
        Me.types = types
    End Sub

#End Region   'Constructors

#Region "Properties"

    Public ReadOnly Property numhits() As Integer
        Get
            ' Undoes the scaling: (2800 + 2 * 100) / 1000 = 3.
            Return CInt((hits + nulls * 100) / 1000)
        End Get
    End Property

    Public ReadOnly Property skew() As Integer
        Get
            ' Distance between the source and target positions, regardless of direction: 5 and 2
            ' give 3.
            Return Math.Abs(src - tgt)
        End Get
    End Property

    ''' <summary>
    ''' Scaled hits dominate, so types and numhits only nudge it: 2800 hits, 1 type and 3 numhits
    ''' give 2798.
    ''' </summary>
    Public ReadOnly Property score() As Double
        Get
            Return hits + types - numhits
        End Get
    End Property

#End Region

#Region "OverLoads"

    Public Overrides Function ToString() As String
        ' Right-aligned columns for tabular output, with the score at four decimals.
        Return String.Format("{0,5} {1,5} {2,12:F4} {3,4} {4,4} {5,4}", src, tgt, score, numhits, nulls, types)
    End Function

#End Region

End Class
End Namespace
