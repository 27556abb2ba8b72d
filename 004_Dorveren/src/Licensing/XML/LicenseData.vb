Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Namespace Licensing.XML
  ''' <summary>
  ''' The licence file's content. The crc attribute covers every stored value, so a file edited by
  ''' hand reads as DataNotValid and one without it as DataNotFound.
  ''' </summary>
  <XmlRoot("License")> <ComVisible(False)> _
  Public Class LicenseData
    Public Sub New()
      Keys = New KeyList : Host = New HostItem : Nodes = New NodeList : Crc = String.Empty
    End Sub
    Public Property Keys As KeyList
    Public Property Host As HostItem
    Public Property Nodes As NodeList
    <XmlAttribute("crc")> Public Property Crc As String
    ' the check of the data as it was read or written, see Check
    <XmlIgnore> Public ReadOnly Property Status As StatusCode = StatusCode.DataNotFound
    Friend Function ComputeCrc() As String
      Dim values As New List(Of String)
      For Each k In Keys
        values.AddRange({k.ID, k.RegKey, k.RegNum, k.ActKey, k.ActAsk})
      Next
      values.AddRange({Host.uuid, Host.disk, Host.syst})
      For Each n In Nodes
        values.AddRange({n.nodeID, n.keyID, n.desc})
      Next
      Return Crc32.Compute(String.Join(vbTab, values))
    End Function
    ''' <summary>
    ''' Run on the data as read or written; later changes in memory do not count as edits.
    ''' </summary>
    Friend Sub Check()
      _Status = If(String.IsNullOrEmpty(Crc), StatusCode.DataNotFound, If(Crc = ComputeCrc(), StatusCode.DataOK, StatusCode.DataNotValid))
    End Sub
  End Class
End Namespace
