' Collects machine identity values for licence checks and reports whether a licence passes each
' check. HostReader picks one of four ways to fill Uuid, Disk and Syst, based on the host type
' stored in the key: local hardware, a network path, domain settings or Azure join data. BaseItem
' copies those values into a plain HostItem. NodeReader reads the machine name, user and board
' text once, when it is constructed. LicenseStatus asks the License for the result of each check
' only when that result is first read, keeps it, and combines the results into a single status, a
' licence mode and a message.
Imports System.IO
Imports System.Management
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace Licensing

    <System.Runtime.InteropServices.ComVisible(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Class HostReader
        Inherits HostItem

        ''' <summary>
        ''' The host type always comes from the key's registration bits, not from the machine, so a
        ''' licence stays bound to the kind of host it was issued for. If the type matches none of
        ''' the four cases, the identity fields keep whatever values they held before.
        ''' </summary>
        Friend Sub Read(FullName As String, Key As KeyItem)
            HostType = Key.Bits.Reg.RegHostType

            Select Case HostType

                Case RegHostTypes.Local
                    ReadLocal(FullName)
                Case RegHostTypes.Network
                    ReadNetwork(FullName)
                Case RegHostTypes.Domain
                    ReadDomain()
                Case RegHostTypes.Azure
                    ReadAzure()

            End Select
        End Sub

        Private Sub ReadLocal(FullName As String)
            ' Keeps only the drive letter and colon of the file's root, for example "C:\" becomes
            ' "C:". That is the form the WMI DeviceId filter below compares against.
            Dim Root = New FileInfo(FullName).Directory.Root.FullName.Substring(0, 2)
            ' Each field gets a fixed default first, so a failed or empty WMI query still leaves a
            ' value that can be compared. Disk defaults to "00000000".
            Syst = "NOT AVAILABLE"
            Uuid = "NOT AVAILABLE"
            Disk = 0.ToString("X8")

            Dim sVal As String
            Try
                Using Searcher = New ManagementObjectSearcher("SELECT Manufacturer, Model FROM Win32_ComputerSystem")
                    Dim collection = Searcher.Get()
                    ' Only the first row returned is used. If the combined text is empty, the
                    ' default is kept.
                    For Each objs In collection

                        sVal = (objs.GetString("Manufacturer") & " " & objs.GetString("Model")).ToUpperInvariant().Trim()
                        If String.IsNullOrEmpty(sVal) OrElse sVal = " " Then Exit For
                        Syst = sVal
                        Exit For

                    Next

                End Using
                Using Searcher = New ManagementObjectSearcher("SELECT UUID FROM Win32_ComputerSystemProduct")
                    Dim collection = Searcher.Get()
                    For Each objs In collection
                        sVal = objs.GetString("UUID").ToUpperInvariant().Trim()
                        If String.IsNullOrEmpty(sVal) Then Exit For
                        Uuid = sVal
                        Exit For
                    Next
                End Using
                Using Searcher = New ManagementObjectSearcher("SELECT VolumeSerialNumber FROM Win32_LogicalDisk WHERE DeviceId='" & Root & "'")
                    Dim collection = Searcher.Get()
                    For Each objs In collection
                        sVal = objs.GetString("VolumeSerialNumber").ToUpperInvariant().Trim()
                        If String.IsNullOrEmpty(sVal) Then Exit For
                        ' Pads the volume serial to 8 characters with leading zeros, so it has the
                        ' same width as the default.
                        Disk = sVal.PadLeft(8, "0"c)
                        Exit For
                    Next
                End Using

            Catch ex As ManagementException
                ' error
            End Try
        End Sub

        Private Sub ReadNetwork(FullName As String)
            ' With On Error Resume Next, a failing statement is skipped. The field it would have
            ' set keeps its earlier value.
            On Error Resume Next
            Dim fullPath = FullName
            Dim tmp = Path.GetFileName(fullPath)
            ' This replaces the file name just read, so Syst ends up holding the upper-cased
            ' directory path of the file. Disk and Uuid are both derived from the path root, for
            ' example "\\server\share".
            tmp = Path.GetDirectoryName(fullPath)
            Dim root = Path.GetPathRoot(fullPath)

            Disk = GetSerialFromUNC(root).ToUpperInvariant().Trim()
            Uuid = GetGuidFromUNC(root).ToUpperInvariant().Trim()
            Syst = tmp.ToUpperInvariant().ToUpperInvariant().Trim()
        End Sub

        Private Sub ReadDomain()
            On Error Resume Next
            Dim Dsys As String = Nothing
            Dim Dfqn As String = Nothing
            Dim Dhst As String = Nothing
            Dim tmp As String = ""

            ' Disk comes from the TCP/IP "Domain" registry value. Whitespace-only text counts as
            ' missing.
            Using reg = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\Tcpip\Parameters\")
                If Not reg Is Nothing Then
                    tmp = reg.GetValue("Domain", "").Trim()
                End If
            End Using
            If Not String.IsNullOrWhiteSpace(tmp) Then Dsys = tmp

            tmp = ""
            ' Uuid comes from the WMI computer-system Domain. When several rows are returned, the
            ' last one wins.
            Using Searcher = New ManagementObjectSearcher("SELECT Domain FROM Win32_Computersystem")
                Dim collection = Searcher.Get()
                For Each objs In collection
                    tmp = objs.GetString("Domain")
                Next
            End Using
            If Not String.IsNullOrWhiteSpace(tmp) Then Dfqn = tmp.Trim()

            tmp = ""
            ' Syst comes from "RegisteredOrganization" under SOFTWARE\<company>\<product> in the
            ' 64-bit registry view. The company and product names are taken from this assembly's
            ' metadata.
            Using registryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Dim sFolder = String.Format("SOFTWARE\{0}\{1}", My.Application.Info.CompanyName, My.Application.Info.ProductName)
                Using productVersion = registryKey.OpenSubKey(sFolder, False)
                    For Each name In productVersion.GetValueNames()
                        Dim var = productVersion.GetValue(name)
                        If name = "RegisteredOrganization" Then
                            tmp = var.trim()
                        End If
                    Next
                End Using
            End Using
            If Not String.IsNullOrWhiteSpace(tmp) Then Dhst = tmp

            ' Any value that is missing is replaced with "#INVALID# Random: " followed by hex
            ' digits from a random number, for example "#INVALID# Random: 0A1B2C3D". The text
            ' changes from one read to the next, so a missing value cannot match a stored one.
            Dim rand = New Random().Next(1000000, Integer.MaxValue - 1).ToString("X8")
            Dim invalid = "#INVALID# Random: " & rand
            Uuid = If(Dfqn, invalid)
            Disk = If(Dsys, invalid)
            Syst = If(Dhst, invalid)
        End Sub

        Private Sub ReadAzure()

            Dim Asys As String = Nothing
            Dim Ajn As String = Nothing
            Dim Ahst As String = Nothing

            Dim ret = AzureReader.GetJoinInfo()
            ' Only a device join fills in values. For every other join type, all three fields fall
            ' back to the "#INVALID#" text.
            Select Case ret.Item1

                Case AzureReader.DSREG_JOIN_TYPE.DSREG_DEVICE_JOIN
                    Ajn = If(String.IsNullOrWhiteSpace(ret.Item2), Nothing, ret.Item2)
                    Asys = If(String.IsNullOrWhiteSpace(ret.Item3), Nothing, ret.Item3)
                    ' Disk becomes the constant "AzureADJoined" whenever a join id is present, so
                    ' among the three fields only Uuid and Syst differ between joined devices.
                    Ahst = If(String.IsNullOrWhiteSpace(ret.Item2), Nothing, "AzureADJoined")

            End Select

            Dim rand = New Random()
            ' Each fallback text records the raw value that was missing, or the join type, so a
            ' dump shows why the Azure read failed. Each one gets its own lower-case random hex
            ' number.
            Uuid = If(Ajn, $"#INVALID# {rand.Next(1000000, Integer.MaxValue - 1):x8} guid:{If(ret.Item2, "null")}")
            Disk = If(Ahst, $"#INVALID# {rand.Next(1000000, Integer.MaxValue - 1):x8} join:{ret.Item1}")
            ' The Syst fallback also appends the diagnostic text that AzureReader gathered. That
            ' buffer is cleared right after, so the next read starts with an empty buffer.
            Syst = If(Asys, $"#INVALID# {rand.Next(1000000, Integer.MaxValue - 1):x8} name:{If(ret.Item3, "null")}{vbLf}{AzureReader.sb}")
            AzureReader.sb.Clear()

        End Sub

        ''' <summary>
        ''' Returns a new HostItem on each call. It is a snapshot of the current fields, so later
        ''' reads do not change it.
        ''' </summary>
        Friend ReadOnly Property BaseItem As HostItem
            Get
                Return New HostItem() With {
                    .Disk = Disk,
                    .Syst = Syst,
                    .Uuid = Uuid,
                    .HostType = HostType
                }
            End Get
        End Property
        ''' <summary>
        ''' Gets the volume serial for the root of the path. Errors are skipped by On Error Resume
        ''' Next, which leaves the serial at zero and leads to the checksum path.
        ''' </summary>
        Private Function GetSerialFromUNC(pPath As String) As String
            On Error Resume Next
            Dim Result As String
            Dim SerialNumber As UIntPtr
            Dim volumeLabel = New StringBuilder(255)
            Dim fileSystemName = New StringBuilder(255)
            ' GetVolumeInformation needs a root that ends in a separator, so "\\server\share"
            ' becomes "\\server\share\".
            pPath = Path.GetPathRoot(pPath)
            If Not pPath.EndsWith(Path.DirectorySeparatorChar) Then
                pPath &= Path.DirectorySeparatorChar
            End If

            NativeMethods.GetVolumeInformation(pPath, volumeLabel, 255, SerialNumber, UIntPtr.Zero, UIntPtr.Zero, fileSystemName, 255)
            ' A zero serial means no usable serial was returned. In that case an 8-digit checksum
            ' of the upper-cased root is used instead, so the value stays stable for the same
            ' share.
            If SerialNumber <> UIntPtr.Zero Then
                Result = SerialNumber.ToUInt32.ToString("X8")
            Else
                ' The root is upper-cased before hashing, so "\\srv\a" and "\\SRV\A" give the same
                ' value.
                Dim bArray = pPath.ToUpperInvariant.From1252ToByteArray()
                Result = GetCrc32(bArray).ToString("X8")
            End If

            Return Result
        End Function
        ''' <summary>
        ''' Builds a GUID-shaped value from a 16-byte hash of the upper-cased path. The same path
        ''' always produces the same text.
        ''' </summary>
        Private Function GetGuidFromUNC(pPath As String) As String
            Dim bArray = pPath.ToUpper.From1252ToByteArray()
            Dim bHash = New Byte(15) {}
            Try
                Using md5 = New MD5Cng()
                    Array.Copy(md5.ComputeHash(bArray), bHash, 16)
                End Using
            Catch ex As System.Reflection.TargetInvocationException
                Using sha512 = New SHA512Cng()
                    Array.Copy(sha512.ComputeHash(bArray), bHash, 16)
                End Using
            End Try
            Return New Guid(bHash).ToString.ToUpper
        End Function
        ''' <summary>
        ''' Reads the first 4 hash bytes as an Int32 in the platform's byte order. When formatted
        ''' with "X8", a negative value shows as its 8-digit two's-complement hex.
        ''' </summary>
        Private Function GetCrc32(bArray As Byte()) As Integer
            Dim nCrc32 As Integer
            Using crc32 = New Crc32
                nCrc32 = BitConverter.ToInt32(crc32.ComputeHash(bArray), 0)
            End Using
            Return nCrc32
        End Function

        ''' <summary>
        ''' Produces a text block for diagnostics: a header row of 48 asterisks, one "label value"
        ''' row per field with LF line endings, then a blank line.
        ''' </summary>
        Friend Function Dump() As String
            Dim sb = New StringBuilder(256)
            sb.AppendFormat("HOST   {1}{0}", vbLf, New String("*"c, 48))
            sb.AppendFormat("Type   {1}{0}", vbLf, HostType)
            sb.AppendFormat("uuid   {1}{0}", vbLf, Uuid)
            sb.AppendFormat("disk   {1}{0}", vbLf, Disk)
            sb.AppendFormat("syst   {1}{0}", vbLf, Syst)
            sb.AppendLine()
            Return sb.ToString()
        End Function
    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Class NodeReader

        ''' <summary>
        ''' The fields start as empty strings, so a lookup that finds nothing leaves them empty and
        ''' the whitespace checks in New pick that up.
        ''' </summary>
        Private _User As String = String.Empty
        Private _Mach As String = String.Empty
        Private _Mobo As String = String.Empty
        Private _Version As String = My.Application.Info.Version.ToString

        Public ReadOnly Property User As String
            Get
                Return _User
            End Get
        End Property
        Public ReadOnly Property Mach As String
            Get
                Return _Mach
            End Get
        End Property
        Public ReadOnly Property Mobo As String
            Get
                Return _Mobo
            End Get
        End Property
        Public ReadOnly Property Version As String
            Get
                Return _Version
            End Get
        End Property

        ''' <summary>
        ''' String.Contains is case-sensitive. These checks match only the upper-case text as it
        ''' appears in Mobo. Microsoft-made systems count as virtual unless the text names Surface.
        ''' </summary>
        Public ReadOnly Property IsVirtual As Boolean
            Get
                With Mobo
                    Return (.Contains("MICROSOFT CORPORATION") AndAlso Not .Contains("SURFACE")) OrElse .Contains("VMWARE") OrElse .Contains("VIRTUAL")
                End With
            End Get
        End Property

        ''' <summary>
        ''' True only for role 1, a member workstation. Member servers (3), domain controllers (4
        ''' and 5) and a failed query (-1) all give False.
        ''' </summary>
        Public ReadOnly Property IsDomainMember As Boolean
            Get
                Return GetDomainRole() = 1
            End Get
        End Property

        ''' <summary>
        ''' Each value is read from WMI first. The registry is tried only when WMI left that value
        ''' blank, and each step has its own Try so one failure does not block the rest.
        ''' </summary>
        Public Sub New()

            Try
                'Win32_ComputerSystem.Manufacturer has precedence when combined with Win32_ComputerSystem.Model

                Using Searcher = New ManagementObjectSearcher("SELECT Name,UserName,Manufacturer,Model FROM Win32_ComputerSystem")
                    Dim collection = Searcher.Get()
                    ' When WMI returns several rows, the last row's values are kept.
                    For Each objs In collection
                        _Mach = objs.GetString("Name")
                        _User = objs.GetString("UserName")
                        _Mobo = objs.GetString("Manufacturer") & " " & objs.GetString("Model")
                    Next
                End Using

            Catch ex As Exception
                ' User not in Admin group
            End Try

            Try
                If String.IsNullOrWhiteSpace(Mach) Then _Mach = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\ComputerName\ActiveComputerName", "ComputerName", "")
            Catch ex As Exception
                ' Unlikely error
            End Try

            Try
                ' Builds the board text from the BIOS manufacturer and product name, joined by a
                ' space, to match the form used by the WMI read.
                If String.IsNullOrWhiteSpace(Mobo) Then _Mobo = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\BIOS", "SystemManufacturer", "") & " " & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\BIOS", "SystemProductName", "")
            Catch ex As Exception
                ' Unlikely error
            End Try

            Try
                If String.IsNullOrWhiteSpace(User) Then _User = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Volatile Environment", "UserName", "")
            Catch ex As Exception
                ' If the registry read throws, the user name of the running process is used
                ' instead.
                _User = Environment.UserName
            End Try

            Try
                ' Removes a domain prefix, so "CORP\jdoe" becomes "jdoe", and after upper-casing
                ' "JDOE".
                If User.Contains("\") Then _User = User.Substring(User.LastIndexOf("\") + 1)
                If User.Contains(" ") Then User.Replace(" ", "_")
            Catch ex As Exception
                ' Unlikely error
            End Try

            ' Machine and user names are upper-cased so they compare without regard to case. Mobo
            ' keeps its original case.
            _Mach = Mach.ToUpperInvariant
            _User = User.ToUpperInvariant

        End Sub

        ''' <summary>
        ''' Shared, so it can be called without a NodeReader. It returns the DomainRole of the first
        ''' row, or -1 if the query fails or returns no rows.
        ''' </summary>
        Friend Shared Function GetDomainRole() As Integer
            Try
                Using Searcher = New ManagementObjectSearcher("SELECT DomainRole FROM Win32_Computersystem")
                    Dim collection = Searcher.Get()

                    ' As per MS Doc:
                    '
                    'Value	Meaning
                    '0 (0x0) Standalone Workstation
                    '1 (0x1) Member Workstation
                    '2 (0x2) Standalone Server
                    '3 (0x3) Member Server
                    '4 (0x4) Backup Domain Controller
                    '5 (0x5) Primary Domain Controller

                    For Each objs In collection
                        Return objs.GetInteger("DomainRole")
                    Next

                End Using
            Catch ex As Exception
                ' Exception in Admin privileges
            End Try
            Return -1
        End Function

        ''' <summary>
        ''' Dump calls IsDomainMember, which runs a fresh WMI query each time Dump is called.
        ''' </summary>
        Friend Function Dump() As String
            Dim sb = New StringBuilder(256)
            sb.AppendFormat("NODE   {1}{0}", vbLf, New String("*"c, 48))
            sb.AppendFormat("mach   {1}{0}", vbLf, Mach)
            sb.AppendFormat("user   {1}{0}", vbLf, User)
            sb.AppendFormat("mobo   {1}{0}", vbLf, Mobo)
            sb.AppendFormat("vers   {1}{0}", vbLf, Version)
            sb.AppendFormat("Virt?  {1}{0}", vbLf, IsVirtual)
            sb.AppendFormat("Role?  {1}{0}", vbLf, IsDomainMember)
            sb.AppendLine()
            Return sb.ToString()
        End Function

    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Class LicenseStatus

        ''' <summary>
        ''' Every check result comes from this License. The properties below read its File, Data and
        ''' View members.
        ''' </summary>
        Private ReadOnly lic As License

        Public Sub New(lic As License)
            Me.lic = lic
        End Sub

        ''' <summary>
        ''' Each field stores one check result. A value of 0 means the check has not run yet, and
        ''' the matching Status_ property fills it on first read.
        ''' </summary>
        Private _File As StatusCode
        Private _Data As StatusCode
        Private _Host As StatusCode
        Private _Keys As StatusCode
        Private _Node As StatusCode

        ''' <summary>
        ''' Sets every check to StatusUnk. Reset does not query the License itself.
        ''' </summary>
        Public Sub Reset()
            _File = StatusCode.StatusUnk
            _Data = StatusCode.StatusUnk
            _Host = StatusCode.StatusUnk
            _Keys = StatusCode.StatusUnk
            _Node = StatusCode.StatusUnk
        End Sub
        Public ReadOnly Property IsOk As Boolean
            Get
                Return LicenseMode <> LicenseModes.InvalidLicense
            End Get
        End Property
        Public ReadOnly Property IsTrial As Boolean
            Get
                Return LicenseMode = LicenseModes.TrialLicense
            End Get
        End Property
        ''' <summary>
        ''' Only a fully passing status counts as valid. A missing registration key alone gives a
        ''' trial, and any other failure makes the licence invalid.
        ''' </summary>
        Public ReadOnly Property LicenseMode As LicenseModes
            Get

                Select Case True
                    Case Status = StatusCode.StatusOk
                        Return LicenseModes.ValidLicense
                    Case Status = StatusCode.RegKeyNotFound
                        Return LicenseModes.TrialLicense
                    Case Else
                        Return LicenseModes.InvalidLicense
                End Select

            End Get
        End Property

        ''' <summary>
        ''' Turns the category of the first failing check into a resource message. Key failures are
        ''' broken down further. A missing registration key returns Nothing, matching the trial mode
        ''' above.
        ''' </summary>
        Public ReadOnly Property Problem() As String
            Get
                Select Case Status_Category
                    Case StatusCode.ErrorFile
                        Return My.Resources.LicenseStatus_File
                    Case StatusCode.ErrorData
                        Return My.Resources.LicenseStatus_Data
                    Case StatusCode.ErrorKeys
                        Select Case _Keys
                            Case StatusCode.ActKeyDeactivated
                                Return My.Resources.LicenseError_Transferred
                            Case StatusCode.ActKeyInvalidData
                                Return My.Resources.LicenseError_ActKeyInvalid
                            Case StatusCode.RegKeyExpired
                                Return My.Resources.LicenseError_Expired
                            Case StatusCode.RegKeyNotFound
                                Return Nothing
                            Case Else
                                Return My.Resources.LicenseStatus_Keys
                        End Select
                    Case StatusCode.ErrorHost
                        Return My.Resources.LicenseStatus_Host
                    Case StatusCode.ErrorNode
                        Return My.Resources.LicenseStatus_Node
                    Case StatusCode.StatusOk
                        Return Nothing
                    Case Else
                        ' For a category not listed above, the text of the specific status code is
                        ' returned instead.
                        Return "License Error : " & Status.ToString
                End Select

            End Get
        End Property
        Public ReadOnly Property Status_Category() As StatusCode
            Get
                Dim value As StatusCode = Status
                ' Setting the low 16 bits makes every code in one category the same value. For
                ' example, a code 0x00030005 becomes 0x0003FFFF. This relies on the category
                ' constants used in Problem having those same high bits with the low 16 bits set.
                If value <> StatusCode.StatusOk Then value = value Or CType(65535, StatusCode)
                Return value
            End Get
        End Property
        Public ReadOnly Property Status() As StatusCode
            Get
                ' The checks are tried in a fixed order: file, data, keys, host, node. The first
                ' failure found is returned, so later checks are not read and do not run.
                Select Case True
                    Case Status_File <> StatusCode.FileOK
                        Return Status_File
                    Case Status_Data <> StatusCode.DataOK
                        Return Status_Data
                    Case Status_Keys <> StatusCode.KeysOK
                        Return Status_Keys
                    Case Status_Host <> StatusCode.HostOK
                        Return Status_Host
                    Case Status_Node <> StatusCode.NodeOK
                        Return Status_Node
                    Case Else
                        Return StatusCode.StatusOk
                End Select
            End Get
        End Property
        Public ReadOnly Property Status_File() As StatusCode
            Get
                ' Checks the file in this order: valid, then missing, then present but not valid.
                ' A missing file is reported as FileNotFound, never as FileNotValid.
                If _File = 0 Then
                    Select Case True
                        Case lic.File.IsValid
                            _File = StatusCode.FileOK
                        Case Not lic.File.Exists
                            _File = StatusCode.FileNotFound
                        Case Else
                            _File = StatusCode.FileNotValid
                    End Select
                End If
                Return _File
            End Get
        End Property
        Public ReadOnly Property Status_Data() As StatusCode
            Get
                If _Data = 0 Then _Data = lic.Data.Status
                Return _Data
            End Get
        End Property
        Public ReadOnly Property Status_Keys() As StatusCode
            Get
                If _Keys = 0 Then _Keys = lic.View.KeyStatus
                Return _Keys
            End Get
        End Property
        Public ReadOnly Property Status_Host() As StatusCode
            Get
                If _Host = 0 Then _Host = lic.View.HostStatus
                Return _Host
            End Get
        End Property
        Public ReadOnly Property Status_Node() As StatusCode
            Get
                If _Node = 0 Then _Node = lic.View.NodeStatus
                Return _Node
            End Get
        End Property

        ''' <summary>
        ''' Reading Status and every Status_ property here runs any check that has not run yet, so
        ''' calling Dump fills all five cached fields.
        ''' </summary>
        Friend Function Dump() As String
            Dim sb = New StringBuilder(256)
            sb.AppendFormat("Status {1}{0}", vbLf, Status)
            sb.AppendFormat("Error  {1}{0}", vbLf, Status_Category)
            sb.AppendFormat("Data   {1}{0}", vbLf, Status_Data)
            sb.AppendFormat("File   {1}{0}", vbLf, Status_File)
            sb.AppendFormat("Keys   {1}{0}", vbLf, Status_Keys)
            sb.AppendFormat("Host   {1}{0}", vbLf, Status_Host)
            sb.AppendFormat("Node   {1}{0}", vbLf, Status_Node)
            sb.AppendLine()
            Return sb.ToString()
        End Function

    End Class

End Namespace
