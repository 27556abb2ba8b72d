' Classifies database items as linked, differing, missing, or duplicate key or record; each
' Description index equals the value plus two.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Namespace Linkers
<ComVisible(False)>
Enum DBItemType As Integer

  <Description("0:OK")>    keyLink =-2
  <Description("1:DIFF")>  keyDiff=-1
  <Description("2:MISS")>  keyMiss= 0

  <Description("3:DUPKEY")> dupKey= 1
  <Description("4:DUPREC")> dupRec= 2

End Enum
End Namespace
