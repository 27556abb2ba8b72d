Imports System.ComponentModel

Namespace Base

Friend Enum EditOperator
    ''' <summary>
    ''' The sign of the value gives the edit direction, and Description holds its diff symbol.
    ''' </summary>
    <Description("-")> Delete = -1
    <Description("=")> Equal = 0
    <Description("+")> Insert = 1
End Enum

Friend Enum LineType As Byte
    miss = 0
    skip = 1
    kill = 2
    link = 3
    ''' <summary>
    ''' bounds marks the sentinel lines SequencerLinks puts at the ends while it sequences; none is
    ''' a line of no kind.
    ''' </summary>
    bounds = 4
    none = 5
End Enum

End Namespace
