Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Namespace Licensing

''' <summary>
''' The licence file (XML: Keys, Host, Nodes) beside the library, what it holds and the edition it
''' grants. Only a valid licence grants its key's edition; anything else is Evaluation.
''' </summary>
<ComVisible(False), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
Public Class License
    Inherits ObservableBase

    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(LicenseData))

    Public Sub New()
        With GetType(License).Assembly
            File = New LicenseFile(Path.Combine(Path.GetDirectoryName(.Location), .GetName.Name & ".lic"))
        End With
        Status = New LicenseStatus(Me)
        View = New LicenseView(Me)
        Load()
    End Sub

    Public ReadOnly Property File As LicenseFile
    Public ReadOnly Property Data As LicenseData
    Public ReadOnly Property Status As LicenseStatus
    Public ReadOnly Property View As LicenseView

    Private _Client As NodeReader
    Public ReadOnly Property Client As NodeReader
        Get
            If _Client Is Nothing Then _Client = New NodeReader
            Return _Client
        End Get
    End Property

    Public ReadOnly Property Edition As Editions
        Get
            If Status.LicenseMode <> LicenseModes.ValidLicense Then Return Editions.Evaluation
            Return View.Edition
        End Get
    End Property

    Public ReadOnly Property IsNetworkFile As Boolean
        Get
            Return File.IsNetwork
        End Get
    End Property

    ''' <summary>
    ''' A licence file that was read and may be written. Otherwise only the File tab shows, to make
    ''' a blank file or pick another path.
    ''' </summary>
    Public ReadOnly Property IsReadWrite As Boolean
        Get
            If Not File.IsValid Then Return False
            Try
                Using IO.File.Open(File.FullName, FileMode.Open, FileAccess.ReadWrite)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property HasKeys As Boolean
        Get
            Return Data.Keys.Any(Function(k) k.RegKey <> String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Reads the file; a missing or unreadable one leaves empty data. Then selects a key.
    ''' </summary>
    Public Sub Load()
        _Data = New LicenseData
        File.IsValid = False
        If File.Exists Then
            Try
                Using fs = IO.File.OpenRead(File.FullName)
                    _Data = CType(Serializer.Deserialize(fs), LicenseData)
                End Using
                File.IsValid = True
            Catch ex As Exception
                _Data = New LicenseData
            End Try
        End If
        Data.Check()
        KeySelect()
        Status.Reset()
        OnPropertyChanged("")
    End Sub

    Public Sub Save()
        Data.Crc = Data.ComputeCrc()
        Using w = XMLAuthor(File.FullName)
            Serializer.Serialize(w, Data, XMLEmptyNameSpace)
        End Using
        File.IsValid = True
        Data.Check()
        Status.Reset()
        OnPropertyChanged("")
    End Sub

    ''' <summary>
    ''' Writes a file with no keys, host or nodes and reads it back.
    ''' </summary>
    Public Sub SaveBlank()
        _Data = New LicenseData
        Save()
        Load()
    End Sub

    ''' <summary>
    ''' Uses another licence file for this session; with no path given the user picks one.
    ''' </summary>
    Public Sub SetLicensePath(Optional fullName As String = Nothing)
        If fullName Is Nothing Then
            Dim dlg = New System.Windows.Forms.OpenFileDialog With {
                .CheckFileExists = False,
                .Filter = "License (*.lic)|*.lic",
                .InitialDirectory = Path.GetDirectoryName(File.FullName),
                .FileName = Path.GetFileName(File.FullName)}
            If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            fullName = dlg.FileName
        End If
        _File = New LicenseFile(fullName)
        Load()
    End Sub

    ''' <summary>
    ''' A new key record, stored as "EVL" until its activation key is saved (LicenseView.Persist).
    ''' </summary>
    Public Sub KeyCreate()
        Dim k = New KeyItem With {.ID = "EVL"}
        Data.Keys.Add(k)
        View.Key = k
    End Sub

    Public Sub KeyDelete()
        If Not View.CanDeleteKey Then Exit Sub
        Data.Nodes.RemoveAll(Function(n) n.keyID = View.Key.ID)
        Data.Keys.Remove(View.Key)
        Save()
    End Sub

    ''' <summary>
    ''' Views the first key that validates, else the first key, else a new one.
    ''' </summary>
    Public Sub KeySelect()
        For Each k In Data.Keys
            View.Key = k
            If View.KeyStatus = StatusCode.KeysOK Then Exit Sub
        Next
        If Data.Keys.Count = 0 Then KeyCreate() Else View.Key = Data.Keys(0)
    End Sub

    Public Function LicDump() As String
        Return String.Format("FILE   {1}{0}{0}", vbLf, File.FullName) & Status.Dump() & View.Host.Dump() & Client.Dump()
    End Function

End Class

<ComVisible(False), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
Public Class LicenseFile

    Friend Sub New(fullName As String)
        Me.FullName = Path.GetFullPath(fullName)
    End Sub

    Public ReadOnly Property FullName As String

    Public ReadOnly Property Exists As Boolean
        Get
            Return IO.File.Exists(FullName)
        End Get
    End Property

    ''' <summary>
    ''' True once the file has been read or written as licence XML.
    ''' </summary>
    Public Property IsValid As Boolean

    ''' <summary>
    ''' A UNC path or a path on a network drive.
    ''' </summary>
    Public ReadOnly Property IsNetwork As Boolean
        Get
            Try
                If New Uri(FullName).IsUnc Then Return True
                Return New DriveInfo(Path.GetPathRoot(FullName)).DriveType = DriveType.Network
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

End Class

End Namespace
