Imports System.Runtime.CompilerServices

<HideModuleName>
<System.Runtime.InteropServices.ComVisible(False)>
Public Module ResultStatusExtensions

    <Extension>
    Public Function IsHighlighted(status As ResultStatus) As Boolean
        ' A nonzero result after masking means the Highlighted bit is set, whatever other flags
        ' the status also carries.
        Return (status And ResultStatus.Highlighted) <> 0
    End Function

    <Extension>
    Public Function IsOutlined(status As ResultStatus) As Boolean
        Return (status And ResultStatus.Outlined) <> 0
    End Function

    ''' <summary>
    ''' Whether the side was updated; without a side (or SideID.none), whether either was.
    ''' </summary>
    <Extension>
    Public Function IsUpdated(status As ResultStatus, Optional id As SideID = SideID.none) As Boolean
        Select Case id
            Case SideID.src : Return (status And ResultStatus.UpdatedSrc) <> 0
            Case SideID.tgt : Return (status And ResultStatus.UpdatedTgt) <> 0
            ' Any other id, including the default none, tests both bits together, so a status with
            ' only UpdatedTgt set returns True here.
            Case Else : Return (status And (ResultStatus.UpdatedSrc Or ResultStatus.UpdatedTgt)) <> 0
        End Select
    End Function

    <Extension>
    Public Function IsUpdateError(status As ResultStatus, id As SideID) As Boolean
        Select Case id
            Case SideID.src : Return (status And ResultStatus.UpdateErrorSrc) <> 0
            Case SideID.tgt : Return (status And ResultStatus.UpdateErrorTgt) <> 0
            ' As in IsUpdated, any id other than src or tgt reports an error on either side,
            ' though here id has no default.
            Case Else : Return (status And (ResultStatus.UpdateErrorSrc Or ResultStatus.UpdateErrorTgt)) <> 0
        End Select
    End Function

    ''' <summary>
    ''' Sets or clears flag in the status variable itself.
    ''' </summary>
    <Extension>
    Public Sub SetFlag(ByRef status As ResultStatus, flag As ResultStatus, value As Boolean)
        ' ByRef writes the result back into the caller's variable; with value False, And Not
        ' clears only the flag's bits, so clearing an unset flag leaves status unchanged.
        status = If(value, status Or flag, status And Not flag)
    End Sub

End Module
