' Declares the three diff edit kinds, valued -1, 0 and 1, each tagged with a one-character symbol
' through Description.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Namespace Differencing
<ComVisible(False)> _
<EditorBrowsable(EditorBrowsableState.Never)> _
<Browsable(False)>
Public Enum Operation
    <Description("-")> Delete = -1
    <Description("=")> Equal = 0
    <Description("+")> Insert = 1
End Enum
End Namespace
