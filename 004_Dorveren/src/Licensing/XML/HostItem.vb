' Holds a host's three identifiers as attributes of a Host element, with a hash that combines
' them.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Namespace Licensing.XML
  <XmlType("Host")> <ComVisible(False)> _
  Public Class HostItem
    ''' <summary>
    ''' Starting with empty strings means GetHashCode has a value to hash on a fresh record.
    ''' </summary>
    Public Sub New()
      uuid = String.Empty : disk = String.Empty : syst = String.Empty
    End Sub
    <XmlAttribute("uuid")> Public Property uuid() As String
    <XmlAttribute("disk")> Public Property disk() As String
    <XmlAttribute("syst")> Public Property syst() As String
    ' which identifiers were read; it follows the key, so it is not stored
    <XmlIgnore> Friend Property HostType As RegHostTypes
    Public Overrides Function GetHashCode() As Integer
      ' If all three are empty the hash is 0; otherwise it is the XOR of the three string hashes.
      If Me.uuid = String.Empty AndAlso Me.disk = String.Empty AndAlso Me.syst = String.Empty Then Return 0
      Return Me.uuid.GetHashCode Xor Me.disk.GetHashCode Xor Me.syst.GetHashCode
    End Function
  End Class
End Namespace
