' Reads the machine's Azure AD join record through the native netapi32 functions and returns its
' join type, tenant ID and tenant display name as a tuple. Each call also rebuilds a readable text
' report in the shared builder sb, so callers should read sb after GetJoinInfo returns. The native
' record is copied into the managed structure, and then its memory is released in a separate step.
Imports System.Runtime.InteropServices
Imports System.Text
Namespace Licensing
    Friend Class AzureReader
        Friend Enum DSREG_JOIN_TYPE
            DSREG_UNKNOWN_JOIN = 0
            DSREG_DEVICE_JOIN = 1
            DSREG_WORKPLACE_JOIN = 2
        End Enum
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure DSREG_JOIN_INFO
            Public JoinType As Integer
            Public pJoinCertificate As IntPtr
            <MarshalAs(UnmanagedType.LPWStr)>
            Public DeviceId As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public IdpDomain As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public TenantId As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public JoinUserEmail As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public TenantDisplayName As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public MdmEnrollmentUrl As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public MdmTermsOfUseUrl As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public MdmComplianceUrl As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public UserSettingSyncUrl As String
            Public pUserInfo As IntPtr
        End Structure
        <DllImport("netapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function NetGetAadJoinInformation(pcszTenantId As String, ByRef ppJoinInfo As IntPtr) As Integer
        End Function

        <DllImport("netapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Sub NetFreeAadJoinInformation(pJoinInfo As IntPtr)
        End Sub

        ''' <summary>
        ''' Shared by all callers and cleared at the start of each GetJoinInfo call, so it holds
        ''' only the most recent report.
        ''' </summary>
        Friend Shared sb As StringBuilder = New StringBuilder()

        Friend Shared Function GetJoinInfo() As (Integer, String, String)
            ' Stays (0, Nothing, Nothing) when the call fails, returns no record or throws. 0
            ' equals DSREG_UNKNOWN_JOIN.
            Dim tpl As (result As Integer, id As String, name As String) = (0, Nothing, Nothing)
            Dim returnValue As Integer
            Dim domain As String = Nothing
            Dim joinInfoPtr As IntPtr = IntPtr.Zero

            sb.Clear()
            sb.AppendLine(New String("="c, 36))

            Try
                Dim joinInfo As DSREG_JOIN_INFO
                returnValue = NetGetAadJoinInformation(domain, joinInfoPtr)
                ' A nonzero return code and a zero return with a null pointer are both reported as
                ' not joined.
                If returnValue <> 0 Then
                    ' The last Win32 error is printed as eight hex digits, so 5 appears as
                    ' 0x00000005.
                    sb.AppendLine($"AadJoinInfo={returnValue}(0x{Marshal.GetLastWin32Error():x8})")
                    sb.AppendLine($"Not AzureAdJoined.")
                ElseIf joinInfoPtr = IntPtr.Zero Then
                    sb.AppendLine($"AadJoinInfo={returnValue} Ptr=0 (0x{Marshal.GetLastWin32Error():x8})")
                    sb.AppendLine($"Not AzureAdJoined.")
                Else
                    ' The strings are copied into managed memory here, so the returned tuple stays
                    ' valid after the native block is freed below.
                    joinInfo = Marshal.PtrToStructure(Of DSREG_JOIN_INFO)(joinInfoPtr)
                    tpl = (result:=joinInfo.JoinType, id:=joinInfo.TenantId, name:=joinInfo.TenantDisplayName)
                    ' For example, 1 prints as DSREG_DEVICE_JOIN, and a value outside the enum
                    ' prints as its number.
                    sb.AppendLine($"JoinType   {CType(joinInfo.JoinType, DSREG_JOIN_TYPE)}")
                    sb.AppendLine($"TenantID   {joinInfo.TenantId}")
                    sb.AppendLine($"TenantName {joinInfo.TenantDisplayName}")
                    sb.AppendLine($"DeviceID   {joinInfo.DeviceId}")
                End If
            Catch ex As Exception
                sb.AppendLine($"AadJoinInfo Error:")
                sb.AppendLine($"{ex.Message}")
            End Try

            Try
                ' This runs in its own Try, so the native block is still freed when marshaling
                ' above threw.
                If joinInfoPtr <> IntPtr.Zero Then NetFreeAadJoinInformation(joinInfoPtr)
            Catch ex As Exception
                sb.AppendLine($"AadFreeInfo Error:")
                sb.AppendLine($"{ex.Message}")
            End Try

            Return tpl
        End Function
    End Class
End Namespace
