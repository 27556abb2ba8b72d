Imports System.Runtime.CompilerServices
Imports Microsoft.Win32

''' <summary>
''' Excel names a workbook synced by OneDrive by its web address (https://d.docs.live.net/cid/… or
''' https://tenant-my.sharepoint.com/personal/user/Documents/…). This maps such names to the local
''' copy and back, from the accounts the OneDrive client registers under
''' HKCU\Software\Microsoft\OneDrive\Accounts.
''' </summary>
<HideModuleName>
<System.Runtime.InteropServices.ComVisible(False)>
Public Module ExcelOneDrive

    Private Const ACCOUNTS As String = "Software\Microsoft\OneDrive\Accounts"

    ''' <summary>
    ''' Each mount: the web root (no trailing "/") and its local folder (no trailing "\").
    ''' </summary>
    Private _mounts As List(Of KeyValuePair(Of String, String))

    Private ReadOnly Property Mounts As List(Of KeyValuePair(Of String, String))
        Get
            If _mounts Is Nothing Then _mounts = ReadMounts()
            Return _mounts
        End Get
    End Property

    Private Function ReadMounts() As List(Of KeyValuePair(Of String, String))
        Dim lst As New List(Of KeyValuePair(Of String, String))
        Try
            Using acc = Registry.CurrentUser.OpenSubKey(ACCOUNTS)
                If acc Is Nothing Then Return lst
                For Each name In acc.GetSubKeyNames
                    Using k = acc.OpenSubKey(name)
                        Dim folder = TryCast(k?.GetValue("UserFolder"), String)
                        If String.IsNullOrEmpty(folder) Then Continue For
                        Dim web As String = Nothing
                        Dim cid = TryCast(k.GetValue("cid"), String)
                        Dim endpoint = TryCast(k.GetValue("ServiceEndpointUri"), String)
                        If name.Equals("Personal", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrEmpty(cid) Then
                            web = "https://d.docs.live.net/" & cid
                        ElseIf Not String.IsNullOrEmpty(endpoint) Then
                            ' e.g. https://tenant-my.sharepoint.com/personal/user/_api
                            web = endpoint.Substring(0, endpoint.LastIndexOf("/"c)) & "/Documents"
                        End If
                        If web IsNot Nothing Then lst.Add(New KeyValuePair(Of String, String)(web, folder.TrimEnd("\"c)))
                    End Using
                Next
            End Using
        Catch ex As Exception
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' True when a OneDrive account is set up here and the mapping isn't switched off.
    ''' </summary>
    Public Function HasOneDrive() As Boolean
        If My.Settings.DisableOneDriveMapping Then Return False
        Return Mounts.Count > 0
    End Function

    ''' <summary>
    ''' The local file of a web name. Without a mapping: the name as given if keepOriginal, else
    ''' "".
    ''' </summary>
    <Extension>
    Public Function GetOneDriveLocalPath(path As String, keepOriginal As Boolean) As String
        If Not String.IsNullOrEmpty(path) AndAlso HasOneDrive() Then
            Dim local = SweepCloudToLocal(path)
            If local <> path Then Return local
        End If
        Return If(keepOriginal, path, "")
    End Function

    ''' <summary>
    ''' A name that is the same for a workbook's web and local spelling: the web form. With
    ''' withRoot False the account's web root is left off, so only the path inside OneDrive
    ''' remains.
    ''' </summary>
    Public Function GetOneDriveKeyPath(path As String, withRoot As Boolean) As String
        If String.IsNullOrEmpty(path) Then Return If(path, "")
        Dim web As String = SweepLocalToCloud(path)
        If Not withRoot Then
            For Each m In Mounts
                If web.StartsWith(m.Key & "/", StringComparison.OrdinalIgnoreCase) Then Return web.Substring(m.Key.Length)
            Next
        End If
        Return web
    End Function

    ''' <summary>
    ''' Replaces a local OneDrive folder at the start of text by its web root.
    ''' </summary>
    Public Function SweepLocalToCloud(text As String) As String
        If String.IsNullOrEmpty(text) Then Return text
        For Each m In Mounts
            If text.Equals(m.Value, StringComparison.OrdinalIgnoreCase) Then Return m.Key
            If text.StartsWith(m.Value & "\", StringComparison.OrdinalIgnoreCase) Then
                Return m.Key & text.Substring(m.Value.Length).Replace("\"c, "/"c)
            End If
        Next
        Return text
    End Function

    ''' <summary>
    ''' Replaces a OneDrive web root at the start of text by its local folder.
    ''' </summary>
    Public Function SweepCloudToLocal(text As String) As String
        If String.IsNullOrEmpty(text) Then Return text
        For Each m In Mounts
            If text.Equals(m.Key, StringComparison.OrdinalIgnoreCase) Then Return m.Value
            If text.StartsWith(m.Key & "/", StringComparison.OrdinalIgnoreCase) Then
                Return m.Value & Uri.UnescapeDataString(text.Substring(m.Key.Length)).Replace("/"c, "\"c)
            End If
        Next
        Return text
    End Function

End Module
