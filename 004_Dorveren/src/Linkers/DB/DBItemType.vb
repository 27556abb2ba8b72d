' Defines five outcomes for keyed database items, each tagged with a numbered label description.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Linkers.DB
<ComVisible(False)> _
Friend Enum DBItemType
    ''' <summary>
    ''' Description numbers run 0 to 4, two above the underlying values -2 to 2.
    ''' </summary>
    <Description("0:OK")> _
    keyLink = -2
    <Description("1:DIFF")> _
    keyDiff = -1
    <Description("2:MISS")> _
    keyMiss = 0
    <Description("3:DUPKEY")> _
    dupKey = 1
    <Description("4:DUPREC")> _
    dupRec = 2
End Enum

End Namespace
