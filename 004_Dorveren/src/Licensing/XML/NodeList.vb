' Holds a Nodes list of Node elements, each linking a node ID to a key ID with a description. The
' IDs are stored as given and upper-cased only when read, so serialised output has upper-case IDs.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Namespace Licensing.XML
  <XmlType("Nodes")> <ComVisible(False)> _
  Public Class NodeList
    Inherits List(Of NodeItem)
  End Class

  <XmlType("Node")> <ComVisible(False)> _
  Public Class NodeItem
    ' empty record
    Public Sub New()
      ' Starting with empty IDs lets the getters call ToUpperInvariant on a fresh record.
      _nodeID = String.Empty : _keyID = String.Empty
    End Sub
    Public Sub New(keyID As String, nodeID As String, desc As String)
      _keyID = keyID : _nodeID = nodeID : Me.desc = desc
    End Sub
    <XmlAttribute("id")> Public Property nodeID As String
      Get
        Return _nodeID.ToUpperInvariant
      End Get
      Set(ByVal value As String)
        _nodeID = value
      End Set
    End Property : Dim _nodeID As String
    <XmlAttribute("key")> Public Property keyID As String
      Get
        Return _keyID.ToUpperInvariant
      End Get
      Set(ByVal value As String)
        _keyID = value
      End Set
    End Property : Dim _keyID As String
    <XmlAttribute("desc")> Public Property desc As String
  End Class
End Namespace
