Imports System.Collections.Specialized
Imports System.Configuration
Imports Microsoft.Win32

''' <summary>
''' Keeps My.Settings as strings under HKCU\Software\Dorveren\Settings, one value per setting. A
''' setting with no value there takes its default.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class RegistrySettingsProvider
    Inherits SettingsProvider

    ''' <summary>
    ''' All settings live as named values under this one key in HKEY_CURRENT_USER, so each Windows
    ''' user keeps separate settings.
    ''' </summary>
    Private Const KEY As String = "Software\Dorveren\Settings"

    Public Overrides Property ApplicationName As String = "Dorveren"

    Public Overrides Sub Initialize(name As String, config As NameValueCollection)
        ' An empty or missing provider name falls back to the class name, since the base
        ' Initialize rejects a null or empty name.
        MyBase.Initialize(If(String.IsNullOrEmpty(name), NameOf(RegistrySettingsProvider), name), config)
    End Sub

    Public Overrides Function GetPropertyValues(context As SettingsContext, collection As SettingsPropertyCollection) As SettingsPropertyValueCollection
        Dim values As New SettingsPropertyValueCollection
        ' With no key, or a key that cannot be opened, k is Nothing and the null-conditional read
        ' gives Nothing for every setting, so each one takes its DefaultValue.
        Using k = OpenKey(False)
            For Each p As SettingsProperty In collection
                Dim v As New SettingsPropertyValue(p)
                Dim stored As Object = k?.GetValue(p.Name)
                v.SerializedValue = If(stored IsNot Nothing, CStr(stored), p.DefaultValue)
                ' Values just read are not dirty, so SetPropertyValues writes back only what was
                ' changed after loading.
                v.IsDirty = False
                values.Add(v)
            Next
        End Using
        Return values
    End Function

    Public Overrides Sub SetPropertyValues(context As SettingsContext, collection As SettingsPropertyValueCollection)
        Using k = OpenKey(True)
            If k Is Nothing Then Exit Sub
            For Each v As SettingsPropertyValue In collection
                ' Only changed user-scoped values are written; application-scoped settings are
                ' never stored here. A Nothing serialized value is written as an empty string,
                ' which later reads back as "" rather than the default.
                If v.IsDirty AndAlso Not v.Property.Attributes.ContainsKey(GetType(ApplicationScopedSettingAttribute)) Then
                    k.SetValue(v.Name, If(CStr(v.SerializedValue), ""))
                End If
            Next
        End Using
    End Sub

    Private Shared Function OpenKey(writable As Boolean) As RegistryKey
        Try
            ' Writing creates the key when absent; reading returns Nothing when absent. Any
            ' exception, such as denied access, also gives Nothing, so reads fall back to defaults
            ' and writes are skipped.
            Return If(writable, Registry.CurrentUser.CreateSubKey(KEY), Registry.CurrentUser.OpenSubKey(KEY))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
