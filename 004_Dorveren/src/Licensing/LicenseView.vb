' Presents one license key of a parent License to a data-bound editing screen. Its properties
' decode the key's registration and activation parts, compare them with the current host, nodes
' and client, and turn the results into status codes, error messages and display rows. Setting Key
' or RegistrationKey calls Reset, which reloads the host data for that key and the license file,
' reloads the nodes, clears the activation inputs and raises a change for every property, so most
' other members assume Key is set and Reset has run. Typed activation input is checked by swapping
' it into the key for a moment and raising ActivationComplete on success. ActivationKey and
' Persist write the key back and save the license.
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Windows.Threading
Imports System.Xml.Serialization

Imports Microsoft.Win32

Namespace Licensing

''' <summary>
''' View model that binds one KeyItem of a License to the screen, with IDataErrorInfo giving
''' per-field validation messages to the binding.
''' </summary>
<ComVisible(False), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
Public Class LicenseView
    Inherits ObservableBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Server addresses. The activation page constant ends with an open query parameter, so a
    ''' language code is meant to be appended to it.
    ''' </summary>
    Friend Const urlCONNECT As String = "https://www.product-help.example"
    Friend Const urlACTPOST As String = "https://www.product-help.example/scripts/actserver.php"
    Friend Const urlACTPAGE As String = "https://www.product-help.example/scripts/activate.php?lang="
    Friend Const urlEXPPOST As String = "https://www.product-help.example/scripts/expserver.php"

    ''' <summary>
    ''' Owning license, which supplies the stored data, client facts, file and status used by nearly
    ''' every check below.
    ''' </summary>
    Public ReadOnly Property Lic As License
    Friend Sub New(parent As License)
        Lic = parent
    End Sub

    Private _Key As KeyItem
    ''' <summary>
    ''' The setter compares by reference, so only assigning a different KeyItem instance triggers
    ''' Reset and reloads host and node data for it.
    ''' </summary>
    Public Property Key As KeyItem
        Get
            Return _Key
        End Get
        Set(value As KeyItem)
            If _Key IsNot value Then
                _Key = value
                Reset()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Host facts for the current key; Reset refills them from the license file path and the key.
    ''' </summary>
    Public ReadOnly Property Host As HostReader = New HostReader

    Public ReadOnly Property Nodes As LicenseNodes = New LicenseNodes(Me)

    ''' <summary>
    ''' Null for local keys. For domain keys a new NodeItem is built with an empty third value
    ''' instead of looked up; other network keys must match a stored node on both key ID and node
    ''' ID.
    ''' </summary>
    Public ReadOnly Property Node As NodeItem
        Get
            Dim n As NodeItem
            If IsNetwork Then
                ' Per-user network keys identify the node by the client user, while per-machine
                ' keys use the client machine.
                Dim nodeId = If(Key.Bits.Reg.IsPerUser, Lic.Client.User, Lic.Client.Mach)
                If IsDomain Then
                    Return New NodeItem(Key.ID, nodeId, "")
                End If
                n = Nodes.FirstOrDefault(Function(nn As NodeItem) nn.KeyID = Key.ID AndAlso nn.NodeID = nodeId)
            Else
                n = Nothing
            End If
            Return n
        End Get
    End Property

    ''' <summary>
    ''' The getter shows the stored key hyphenated. The setter wipes all other key fields first, so
    ''' a new registration key never keeps an old activation.
    ''' </summary>
    Public Property RegistrationKey As String
        Get
            Return KeyItem.Hyphenate(Key.RegKey)
        End Get
        Set(value As String)
            Key.Clear()
            Key.RegKey = value
            Reset()
        End Set
    End Property

    Public Property RegistrationNumber As String
        Get
            Return Key.RegNum
        End Get
        Set(value As String)
            If Key.RegNum <> value Then
                Key.RegNum = value
                OnPropertyChanged("RegistrationNumber")
            End If
        End Set
    End Property
    ''' <summary>
    ''' One zero-padded entry per host, e.g. NumHosts 3 gives "0001", "0002", "0003"; a network key
    ''' always gives just "0001".
    ''' </summary>
    Public ReadOnly Property RegistrationNumberList As List(Of String)
        Get
            Return Enumerable.Range(1, NumHosts).Select(Function(e) e.ToString("D4")).ToList
        End Get
    End Property

    ''' <summary>
    ''' Stored in the key as a decimal string. Val reads the leading digits, so a blank or
    ''' non-numeric string comes back as 0.
    ''' </summary>
    Public Property ActivationAsk As ActivationQuestions
        Get
            Return CInt(Val(Key.ActAsk))
        End Get
        Set(value As ActivationQuestions)
            If Key.ActAsk <> CInt(value).ToString("D") Then
                Key.ActAsk = CInt(value).ToString("D")
                OnPropertyChanged("ActivationAsk")
            End If
        End Set
    End Property

    Private _ActivationAnswer As String = String.Empty
    Public Property ActivationAnswer As String
        Get
            Return _ActivationAnswer
        End Get
        Set(value As String)
            ' Input is trimmed and upper-cased before comparing, so " ab " and "AB" count as the
            ' same value. ActivationString depends on the answer, so it is notified too.
            If _ActivationAnswer <> value.Trim.ToUpperInvariant Then
                _ActivationAnswer = value.Trim.ToUpperInvariant
                OnPropertyChanged("ActivationAnswer")
                OnPropertyChanged("ActivationString")
            End If
        End Set
    End Property

    Public Property ActivationKey As String
        Get
            Return KeyItem.Hyphenate(Key.ActKey)
        End Get
        Set(value As String)
            If Key.ActKey <> value Then
                Key.ActKey = value
                ' Only a non-empty activation key is saved at once; clearing it changes the key in
                ' memory without a save.
                If value <> String.Empty Then
                    Persist()
                End If
                OnPropertyChanged("ActivationKey")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handler for ActivationComplete; the directive tells the listener whether the accepted input
    ''' was a fresh activation or a transfer.
    ''' </summary>
    <ComVisible(False), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Delegate Sub ActivationCompleteEventHandler(directive As ActivationDirectives)

    Public Event ActivationComplete As ActivationCompleteEventHandler

    Private _ActivationKeyInput As String = String.Empty
    Public Property ActivationKeyInput As String
        Get
            Return KeyItem.Hyphenate(_ActivationKeyInput)
        End Get
        Set(value As String)
            If _ActivationKeyInput <> value Then
                _ActivationKeyInput = value
                If value <> String.Empty Then
                    ' Non-empty input is judged at once: a valid key raises ACT, a deactivation
                    ' key raises TRF, and anything else only beeps. The change notification
                    ' follows the event either way.
                    Select Case ActivationInputStatus
                        Case StatusCode.ActKeyOK
                            RaiseEvent ActivationComplete(ActivationDirectives.ACT)
                        Case StatusCode.ActKeyDeactivated
                            RaiseEvent ActivationComplete(ActivationDirectives.TRF)
                        Case Else
                            Beep()
                    End Select
                End If
                OnPropertyChanged("ActivationKeyInput")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Judges the typed input with the key's own decoder by putting it into Key.ActKey for a moment
    ''' and restoring the stored value before returning, so the saved activation is left as it was.
    ''' </summary>
    Public ReadOnly Property ActivationInputStatus As StatusCode
        Get
            Dim s = Key.ActKey
            Key.ActKey = _ActivationKeyInput
            Dim status_ = Key.Bits.Act.Status
            ' A key that decodes correctly but was made for other hardware still fails, because
            ' its embedded hash must equal the hash computed from the current host.
            If status_ = StatusCode.ActKeyOK AndAlso Key.Bits.Act.Hash <> Key.ComputeActivationHash(Host) Then
                status_ = StatusCode.ActKeyInvalidData
            End If
            Key.ActKey = s
            Return status_
        End Get
    End Property

    ''' <summary>
    ''' Maps the registration edition to the public Editions enum. Any edition not listed, including
    ''' undefined values, is shown as Evaluation.
    ''' </summary>
    Public ReadOnly Property Edition As Editions
        Get
            Select Case Key.Bits.Reg.Edition
                Case RegEditions.Dev
                    Return Editions.Developer
                Case RegEditions.Pro
                    Return Editions.Professional
                Case RegEditions.OEM
                    Return Editions.OEM
                Case Else
                    Return Editions.Evaluation
            End Select
        End Get
    End Property

    Public ReadOnly Property CanDeleteKey As Boolean
        Get
            Dim kStatus = KeyStatus
            Dim rStatus = RegistrationStatus
            Dim aStatus = ActivationStatus

            ' Checks run in order: a key with no registration text can't be deleted, while
            ' temporary, badly registered or deactivated keys can.
            If IsNew Then Return False
            If IsTemporary Then Return True
            If RegistrationStatus <> StatusCode.RegKeyOK Then Return True
            If ActivationStatus = StatusCode.ActKeyDeactivated Then Return True

            Return False
        End Get
    End Property

    Public ReadOnly Property IsTemporary As Boolean
        Get
            ' Keys with no expiry carry Date.MaxValue, so any earlier date marks the key as
            ' temporary.
            Return Key.Bits.Reg.DateExpires < Date.MaxValue
        End Get
    End Property

    Public ReadOnly Property IsMultiUser As Boolean
        Get
            Return NumHosts > 1
        End Get
    End Property

    Public ReadOnly Property IsNetwork As Boolean
        Get
            Return Key.Bits.Reg.IsNetwork
        End Get
    End Property

    Public ReadOnly Property IsNew As Boolean
        Get
            Return Key.RegKey.Length = 0
        End Get
    End Property

    Public ReadOnly Property IsLocal As Boolean
        Get
            Return Not Key.Bits.Reg.IsNetwork
        End Get
    End Property

    Public ReadOnly Property IsDomain As Boolean
        Get
            Return Key.Bits.Reg.IsDomain
        End Get
    End Property

    Public ReadOnly Property IsNetworkPerMachine As Boolean
        Get
            Return Key.Bits.Reg.IsNetwork AndAlso Not Key.Bits.Reg.IsPerUser
        End Get
    End Property

    Public ReadOnly Property IsNetworkPerUser As Boolean
        Get
            Return Key.Bits.Reg.IsNetwork AndAlso Key.Bits.Reg.IsPerUser
        End Get
    End Property

    ''' <summary>
    ''' Reg.Number means hosts for a local key and nodes for a network key. For example, a local key
    ''' with Number 3 gives NumHosts 3 and NumNodes 1, and a network key with Number 3 gives the
    ''' reverse.
    ''' </summary>
    Public ReadOnly Property NumHosts As Integer
        Get
            If Not Key.Bits.Reg.IsNetwork Then Return Key.Bits.Reg.Number
            Return 1
        End Get
    End Property

    Public ReadOnly Property NumNodes As Integer
        Get
            If Not Key.Bits.Reg.IsNetwork Then Return 1
            Return Key.Bits.Reg.Number
        End Get
    End Property

    Public ReadOnly Property ActivationDirective As ActivationDirectives
        Get
            ' A transfer is offered only when registration and activation are both OK; every other
            ' state asks for activation.
            If RegistrationStatus <> StatusCode.RegKeyOK OrElse ActivationStatus <> StatusCode.ActKeyOK Then Return ActivationDirectives.ACT

            Return ActivationDirectives.TRF
        End Get
    End Property

    Public ReadOnly Property ActivationDirectiveIsACT As Boolean
        Get
            Return ActivationDirective = ActivationDirectives.ACT
        End Get
    End Property

    Public ReadOnly Property ActivationString As String
        Get
            ' Text built from host data, the current directive and the user's answer, to be sent
            ' or shown for activation.
            Return Key.ComputeActivationString(Host, ActivationDirective, ActivationAnswer)
        End Get
    End Property

    Public ReadOnly Property KeyStatus As StatusCode
        <DebuggerHidden>
        <DebuggerNonUserCode>
        <DebuggerStepThrough>
        Get
            ' Registration problems are reported before activation ones, so a key failing both
            ' shows only its registration status.
            If RegistrationStatus <> StatusCode.RegKeyOK Then Return RegistrationStatus
            If ActivationStatus <> StatusCode.ActKeyOK Then Return ActivationStatus

            Return StatusCode.KeysOK
        End Get
    End Property

    Public ReadOnly Property RegistrationStatus As StatusCode
        <DebuggerHidden>
        <DebuggerNonUserCode>
        <DebuggerStepThrough>
        Get
            ' An empty registration key is reported as not found before any decoding is tried.
            If Key.RegKey = "" Then Return StatusCode.RegKeyNotFound

            ' A key that decodes correctly must also match this program's major version, the
            ' license file's network mode, the virtual-machine allowance and domain membership;
            ' any mismatch becomes RegKeyInvalidData.
            If Key.Bits.Reg.Status = StatusCode.RegKeyOK Then

                If My.Application.Info.Version.Major <> Key.Bits.Reg.Release Then Return StatusCode.RegKeyInvalidData
                If Lic.IsNetworkFile <> Key.Bits.Reg.IsNetwork Then Return StatusCode.RegKeyInvalidData
                If Not Key.Bits.Reg.IsVirtualAllowed AndAlso Lic.Client.IsVirtual Then Return StatusCode.RegKeyInvalidData
                If Key.Bits.Reg.IsDomain AndAlso Not Lic.Client.IsDomainMember Then Return StatusCode.RegKeyInvalidData

            End If

            Return Key.Bits.Reg.Status
        End Get
    End Property

    Public ReadOnly Property ActivationStatus As StatusCode
        Get
            ' With no registration key, activation reports OK so that only the registration error
            ' surfaces through KeyStatus.
            If String.IsNullOrWhiteSpace(Key.RegKey) Then Return StatusCode.ActKeyOK

            If Key.Bits.Act.Status = StatusCode.ActKeyOK AndAlso Key.Bits.Act.Hash <> Key.ComputeActivationHash(Host) Then Return StatusCode.ActKeyInvalidData
            Return Key.Bits.Act.Status
        End Get
    End Property

    Public ReadOnly Property HostStatus As StatusCode
        Get
            ' A missing host, or one whose hash code is zero, counts as not found.
            If Host Is Nothing OrElse Host.GetHashCode = 0 Then Return StatusCode.HostNotFound
            Dim matches = 0
            ' Disk, system and UUID are each compared with the host stored in the license data.
            ' All three must match: for example, matching disk and UUID but a different system
            ' gives 2 and HostNotValid.
            matches += If(Host.Disk = Lic.Data.Host.Disk, 1, 0)
            matches += If(Host.Syst = Lic.Data.Host.Syst, 1, 0)
            matches += If(Host.Uuid = Lic.Data.Host.Uuid, 1, 0)
            If matches < 3 Then Return StatusCode.HostNotValid
            Return StatusCode.HostOK
        End Get
    End Property

    Public ReadOnly Property NodeStatus As StatusCode
        Get
            ' A missing node is an error only when the license file is a network file.
            If Node Is Nothing AndAlso Lic.File.IsNetwork Then Return StatusCode.NodeNotFound
            Return StatusCode.NodeOK
        End Get
    End Property

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' No object-level error; all validation goes through the per-property indexer below.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Counts invalid-code results for this view instance across all queries; it is never reset
    ''' here.
    ''' </summary>
    Private _attemptsInvalidKeys As Integer
    ''' <summary>
    ''' Returns a message for a bound property name; an empty string or Nothing means the field is
    ''' valid, and unknown names are always valid.
    ''' </summary>
    Default Public ReadOnly Property ErrorInfoItem(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim message = "" ' Initialize empty error string to assume Validate() passes
            Select Case propertyName

                ' test for registrationkey requirements
                Case "RegistrationKey"

                    Select Case RegistrationStatus ' get status of public reg key data
                        Case StatusCode.RegKeyOK
                            ' A valid key already stored under a different ID should be edited
                            ' there rather than added again.
                            If Lic.Data.Keys.Where(Function(e) e.RegKey = Key.RegKey AndAlso e.ID <> Key.ID).Count > 0 Then
                                message = My.Resources.LicenseError_EditExisting
                            End If
                            ' Stored keys must all share one RegHostType. If they span more than
                            ' one, this message replaces the duplicate message above.
                            If Lic.Data.Keys.GroupBy(
                                        Function(e)
                                            Return e.Bits.Reg.RegHostType
                                        End Function).Count > 1 Then
                                message = "Key conflicts with existing keys. Delete those or use an empty license file."
                            End If
                        Case StatusCode.RegKeyInvalidCode ' Code is invalid = regkey data did not decrypt properly
                            ' Each time the binding queries a key that fails to decode, this
                            ' counts as an attempt. For example, after the second query the
                            ' message shows 3 remaining, and from the fifth onward the too-many
                            ' message is shown.
                            _attemptsInvalidKeys += 1
                            If _attemptsInvalidKeys >= 5 Then
                                message = My.Resources.LicenseError_AttemptsTooMany
                            Else
                                message = String.Format(My.Resources.LicenseError_AttemptsRemaining & " {0}", 5 - _attemptsInvalidKeys)
                            End If
                        Case StatusCode.RegKeyExpired ' code was valid and decrypted but datetime expired
                            message = My.Resources.LicenseError_Expired
                        Case StatusCode.RegKeyInvalidData ' Code was valid but property values are not
                            ' Repeats the RegistrationStatus checks in the same order so that the
                            ' first failing rule picks the message.
                            If Key.Bits.Reg.Release <> My.Application.Info.Version.Major Then
                                message = My.Resources.LicenseError_Release
                            ElseIf Key.Bits.Reg.IsNetwork AndAlso Not Lic.IsNetworkFile Then
                                message = My.Resources.LicenseError_Network
                            ElseIf Not Key.Bits.Reg.IsNetwork AndAlso Lic.IsNetworkFile Then
                                message = My.Resources.LicenseError_Local
                            ElseIf Not Key.Bits.Reg.IsVirtualAllowed AndAlso Lic.Client.IsVirtual Then
                                message = My.Resources.LicenseError_Virtual
                            ElseIf Key.Bits.Reg.IsDomain AndAlso Not Lic.Client.IsDomainMember Then
                                message = "Key is for Domain Workstations only."
                            Else
                                message = My.Resources.LicenseError_Data
                            End If
                        Case StatusCode.RegKeyNotFound ' regkey not found
                            message = My.Resources.LicenseError_RegKeyNotFound + RegistrationStatus.ToString
                        Case Else
                            message = My.Resources.LicenseError_RegKeyInvalid + RegistrationStatus.ToString
                    End Select
                    Return message

                ' test for activation input requirements
                Case "ActivationKeyInput"
                    ' Statuses not listed here leave the message as an empty string, so they show
                    ' no error.
                    Select Case ActivationInputStatus
                        Case StatusCode.ActKeyNotFound 'Registered but no activation key
                            message = My.Resources.LicenseError_ActKeyNotFound
                        Case StatusCode.ActKeyInvalidCode 'Registered and act key failed to decode
                            message = My.Resources.LicenseError_ActKeyInvalid ' Try again
                        Case StatusCode.ActKeyInvalidData
                            message = My.Resources.LicenseError_ActDataInvalid ' Try again
                        Case StatusCode.ActKeyDeactivated 'Registered with activation key but key is empty i.e. file has been transferred
                            message = My.Resources.LicenseError_Transferred
                        Case StatusCode.ActKeyOK
                            message = Nothing
                    End Select
                    Return message

                ' test for activation static property requirement
                Case "ActivationKey"
                    Select Case ActivationStatus
                        Case StatusCode.ActKeyNotFound 'Registered but no activation key
                            message = My.Resources.LicenseError_ActKeyNotFound
                        Case StatusCode.ActKeyInvalidCode 'Registered and act key failed to decode
                            message = My.Resources.LicenseError_ActKeyInvalid ' Try again
                        Case StatusCode.ActKeyInvalidData
                            message = My.Resources.LicenseError_ActDataInvalid ' Try again
                        Case StatusCode.ActKeyDeactivated 'Registered with activation key but key is empty i.e. file has been transferred
                            message = My.Resources.LicenseError_Transferred
                        Case StatusCode.ActKeyOK
                            message = Nothing
                    End Select
                    Return message

                Case Else
                    Return Nothing
            End Select
        End Get

    End Property

    Public Sub Persist()
        Dim r = Lic.Data.Keys
        ' Only a key with the evaluation ID is renamed and checked here. It is refused when a
        ' non-evaluation key with the same registration text already exists.
        If Key.ID = "EVL" Then '- - - - - - allow only one evaluation per pc
            If r.FirstOrDefault(Function(e) e.RegKey = Key.RegKey And e.ID <> "EVL") IsNot Nothing Then
                Throw New Exception(My.Resources.LicenseError_Exists)
            End If
            Dim prefix As String
            prefix = Edition.Description
            Dim keyz As List(Of KeyItem)
            ' Counts stored keys whose first three ID characters equal the edition prefix, to
            ' build a unique ID for this key.
            keyz = r.Where(Function(e) e.ID.Substring(0, 3) = prefix).ToList
            If keyz.Count = 0 Then
                Key.ID = prefix
            Else
                ' With no matching keys the ID is the bare prefix; with two matching keys, for
                ' example, it becomes the prefix followed by 1.
                Key.ID = prefix & (keyz.Count - 1) ' if other keys are in list add the number for unique key
            End If
            ' Sorts by ID and refills the same list object, so other holders of that list see the
            ' new order.
            Dim sorted = r.OrderBy(Function(o) o.ID).ToList
            r.Clear()
            r.AddRange(sorted)
        End If
        r = Nothing
        With Lic
            ' The current host facts are copied into the license data before saving, so the saved
            ' file records this machine.
            .Data.Host = Host.BaseItem
            .Save()
        End With
    End Sub

    Public Sub Reset()
        ' The host must be read first, because the nodes, the activation checks and the refreshed
        ' bindings all depend on it.
        Host.Read(Lic.File.FullName, Key)
        Nodes.ReadFromData()
        ActivationKeyInput = String.Empty
        ActivationAnswer = String.Empty
        Lic.Status.Reset()
        ' An empty property name tells bindings that every property changed, on both the license
        ' and this view.
        Lic.OnPropertyChanged("")
        OnPropertyChanged("")
    End Sub


    Public ReadOnly Property ViewKeyBits As String
        <DebuggerHidden>
        <DebuggerNonUserCode>
        <DebuggerStepThrough>
        Get
            With Key.Bits.Reg
                ' Three lines separated by line feeds: edition, install kind, then type, with
                ' "exp:" and the expiry date attached directly when the key is temporary.
                Return String.Format("{1}{0}{2}{0}{3}", vbLf, .Edition.ToDescription, .RegInstall.ToDescription, .Type.ToString & If(IsTemporary, "exp:" & .DateExpires.ToShortDateString, ""))
            End With
        End Get
    End Property

    ''' <summary>
    ''' One display row: a group header, a label, a value and a status text such as OK or XXX.
    ''' </summary>
    <ComVisible(False), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Structure ViewItem ' property value status pair
        Public Property Type As String   'Group header value
        Public Property Name As String   'Name
        Public Property Value As String   'Value
        Public Property Status As String   'Status

        Public Sub New(Optional Type As String = "", Optional Name As String = "", Optional Value As String = "", Optional Status As String = "")
            Me.Type = Type
            Me.Name = Name
            Me.Value = Value
            Me.Status = Status
        End Sub
    End Structure

    Public ReadOnly Property ViewList As List(Of ViewItem)
        Get

            Dim l As List(Of ViewItem)
            l = New List(Of ViewItem)
            ' Rows are built in stages with early returns: no key, edited data, or undefined
            ' registration values each stop the list before any activation or host rows are added.
            If Key Is Nothing OrElse Key.RegKey.Length = 0 Then ' exit from empty key ('evaluation')
                l.Add(New ViewItem("", "", "No Key", ""))
                Return l
            End If
            ' When the stored data fails its check, only an explanation telling the user to undo
            ' edits or clear the file is shown.
            If Lic.Status.Status_Data <> StatusCode.DataOK Then ' add exit for compromised data (i.e. the file was edited) 
                l.Add(New ViewItem("File", "Validation", Lic.Status.Status_Data.ToString, BoolTranslator(False)))
                l.Add(New ViewItem("File", "", "", ""))
                l.Add(New ViewItem("File", "", "The file appears to be edited.", ""))
                l.Add(New ViewItem("File", "", "", ""))
                l.Add(New ViewItem("File", "", "Please undo your edits or ", ""))
                l.Add(New ViewItem("File", "", "clear the file and re-register.", ""))
                l.Add(New ViewItem("File", "", "", ""))
                l.Add(New ViewItem("File", "", "If problems remain send file", ""))
                l.Add(New ViewItem("File", "", "to support@product-help.example", ""))
                Return l
            End If

            ' add key information

            l.Add(New ViewItem("License", "RegKey", RegistrationKey, If(RegistrationStatus = StatusCode.RegKeyOK, BoolTranslator(True), RegistrationStatus.ToString)))
            l.Add(New ViewItem("License", "Edition", Key.Bits.Reg.Edition.ToDescription))
            l.Add(New ViewItem("License", "Release", Key.Bits.Reg.Release.ToDescription))
            l.Add(New ViewItem("License", "Install", If(IsMultiUser, "MultiUser ", "") & Key.Bits.Reg.RegInstall.ToDescription))
            If IsNetwork Then
                If IsNetworkPerMachine Then
                    l.Add(New ViewItem("License", "Computers", Key.Bits.Reg.Number.ToString))
                Else
                    l.Add(New ViewItem("License", "Users", Key.Bits.Reg.Number.ToString))
                End If
            Else
                If IsMultiUser Then
                    l.Add(New ViewItem("License", "Number", $"{RegistrationNumber} / {Key.Bits.Reg.Number:D4}"))
                End If
            End If
            If IsTemporary Then l.Add(New ViewItem("License", "Type", Key.Bits.Reg.Type.ToString & " exp:" & Key.Bits.Reg.DateExpires.ToShortDateString))
            If Not Key.Bits.Reg.IsVirtualAllowed AndAlso Lic.Client.IsVirtual Then
                l.Add(New ViewItem("License", "Environment", "Virtual Machine", BoolTranslator(False))) ' virtual error
            End If
            ' Enum fields decoded from the key may hold values the enums don't define; if so, the
            ' list ends with a message to contact support.
            If Not [Enum].IsDefined(Key.Bits.Reg.RegInstall.GetType, Key.Bits.Reg.RegInstall) OrElse
                Not [Enum].IsDefined(Key.Bits.Reg.Edition.GetType, Key.Bits.Reg.Edition) OrElse
                Not [Enum].IsDefined(Key.Bits.Reg.Release.GetType, Key.Bits.Reg.Release) Then
                l.Add(New ViewItem("", "", "Invalid Registration Key,", ""))
                l.Add(New ViewItem("", "", "contact support@product-help.example", ""))
                Return l
            End If

            ' add activation information

            If ActivationStatus = StatusCode.ActKeyOK Then
                ' A valid activation shows one row; otherwise the status and hardware index are
                ' added to help diagnose the failure.
                l.Add(New ViewItem("Activation", "ActKey", ActivationKey, BoolTranslator(True)))
            Else
                l.Add(New ViewItem("Activation", "ActKey", ActivationKey, BoolTranslator(False)))
                l.Add(New ViewItem("Activation", "Status", ActivationStatus.ToString, BoolTranslator(False)))
                l.Add(New ViewItem("Activation", "HW index", CStr(Key.Bits.Act.Idx), BoolTranslator(False)))
            End If

            ' add host information
            If IsNetwork AndAlso Not IsDomain AndAlso Host.Syst <> Lic.Data.Host.Syst Then
                ' For non-domain network keys, a system value that differs from the stored one is
                ' shown as a path mismatch rather than as hardware rows.
                l.Add(New ViewItem("Path", "Locked to:", Host.Syst))
                l.Add(New ViewItem("Path", "Current  :", Lic.Data.Host.Syst, BoolTranslator(False)))
                l.Add(New ViewItem("Path", "NoMatch!  ", "Adjust path or Reactivate for current.", BoolTranslator(False)))
            Else
                ' Domain keys reuse the same three host fields but label them TCP, DOM and ORG;
                ' each row is marked by comparing it with the stored host.
                l.Add(New ViewItem("Hardware", If(IsDomain, "TCP", "UUID"), Host.Uuid, BoolTranslator(Host.Uuid = Lic.Data.Host.Uuid)))
                l.Add(New ViewItem("Hardware", If(IsDomain, "DOM", "DISK"), Host.Disk, BoolTranslator(Host.Disk = Lic.Data.Host.Disk)))
                l.Add(New ViewItem("Hardware", If(IsDomain, "ORG", "SYST"), Host.Syst, BoolTranslator(Host.Syst = Lic.Data.Host.Syst)))
            End If
            Return l
        End Get
    End Property
    ''' <summary>
    ''' Turns a check result into the status text used in the display rows: "OK" for true and "XXX"
    ''' for false.
    ''' </summary>
    Private Function BoolTranslator(b As Boolean) As String
        If b Then
            Return "OK"
        End If
        Return "XXX"
    End Function

End Class

End Namespace
