' Holds licence keys as a Keys list of Key elements, and normalises every attribute when it is
' set. Setting the registration or activation key strips hyphens, upper-cases the value and has
' the KeyBits helper parse it again. The activation key is also checked with IsListed. The record
' also builds the hyphenated display form, and the activation hash and request string for a
' HostItem.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Namespace Licensing.XML
  <XmlType("Keys")> <ComVisible(False)> _
  Public Class KeyList
    Inherits List(Of KeyItem)
  End Class

  <XmlType("Key")> <ComVisible(False)> _
  Public Class KeyItem
    ' empty record
    Public Sub New()
      ' The fields are assigned directly, not through the setters, so Bits.Parse is not called
      ' before _bits exists on the next line.
      _ID = String.Empty : _reg = String.Empty : _num = String.Empty
      _act = String.Empty : _ask = String.Empty : _bits = New Internals.KeyBits(Me)
    End Sub
    <XmlAttribute("id")> Public Property ID() As String
      Get
        Return _ID
      End Get
      Set(ByVal value As String)
        _ID = value.ToUpperInvariant
      End Set
    End Property : Dim _ID As String
    <XmlAttribute("reg")> Public Property RegKey() As String
      Get
        Return _reg
      End Get
      Set(ByVal value As String)
        _reg = value.ToUpperInvariant.Replace("-", "").Trim : Bits.Parse()
      End Set
    End Property : Dim _reg As String
    <XmlAttribute("num")> Public Property RegNum() As String
      Get
        ' Val reads the leading number and the result is clamped to at least 1 and padded to four
        ' digits: "7" gives "0007", and "" or "-3" gives "0001".
        Return Math.Max(1, CInt(Val(_num))).ToString("D4")
      End Get
      Set(ByVal value As String)
        _num = Math.Max(1, CInt(Val(value))).ToString("D4")
      End Set
    End Property : Dim _num As String
    <XmlAttribute("act")> Public Property ActKey() As String
      Get
        Return _act
      End Get
      Set(ByVal value As String)
        ' Parse runs before IsListed, so the listing check sees the newly normalised key.
        _act = value.ToUpperInvariant.Replace("-", "").Trim : Bits.Parse() : Bits.IsListed()
      End Set
    End Property : Dim _act As String
    <XmlAttribute("ask")> Public Property ActAsk() As String
      Get
        ' The value is clamped to 1..5, so "9" reads "5" and "" reads "1".
        Return Math.Min(5, Math.Max(1, CInt(Val(_ask)))).ToString("D")
      End Get
      Set(ByVal value As String)
        _ask = Math.Min(5, Math.Max(1, CInt(Val(value)))).ToString("D")
      End Set
    End Property : Dim _ask As String
    ' helper
    <XmlIgnore> Friend ReadOnly Property Bits() As Internals.KeyBits
      Get
        Return _bits
      End Get
    End Property : Dim _bits As Internals.KeyBits
    Friend Sub Clear()
      ' Clearing through the setters leaves ActAsk "1" and RegNum "0001", not empty. Both key
      ' setters also make Bits parse the now-empty keys.
      Me.ActAsk = String.Empty : Me.ActKey = String.Empty : Me.RegNum = String.Empty : Me.RegKey = String.Empty
    End Sub
    ''' <summary>
    ''' Groups of seven separated by "-": a 21-character key reads "AAAAAAA-BBBBBBB-CCCCCCC".
    ''' </summary>
    Friend Shared Function Hyphenate(key As String) As String
      If String.IsNullOrEmpty(key) Then Return String.Empty
      ' (Length + 6) \ 7 rounds up to whole groups, and the last group keeps only the remaining
      ' characters. A 10-character key gives 2 groups, "AAAAAAA-BBB".
      Return String.Join("-", Enumerable.Range(0, (key.Length + 6) \ 7).Select(Function(i) key.Substring(i * 7, Math.Min(7, key.Length - i * 7))))
    End Function
    ''' <summary>
    ''' Ties an activation to this key, seat and host: the CRC-32 of the five joined.
    ''' </summary>
    Friend Function ComputeActivationHash(host As HostItem) As String
      ' Tab is the separator, so each field's boundary is kept in the checksummed text.
      Return Crc32.Compute(String.Join(vbTab, RegKey, RegNum, host.uuid, host.disk, host.syst))
    End Function
    ''' <summary>
    ''' The request the user sends for an activation key: directive, key, seat, question and answer,
    ''' then the host hash, separated by ":".
    ''' </summary>
    Friend Function ComputeActivationString(host As HostItem, directive As ActivationDirectives, answer As String) As String
      ' The key is hyphenated and the seat is already four digits, so the request shows both in
      ' their display forms.
      Return String.Join(":", directive.ToString, Hyphenate(RegKey), RegNum, ActAsk, answer, ComputeActivationHash(host))
    End Function
    Public Overrides Function ToString() As String
      ' Placeholder {0} is the separator, giving output such as "ID : AAAAAAA-BBBBBBB".
      Return String.Format("{1}{0}{2}", " : ", Me.ID, Hyphenate(Me.RegKey))
    End Function
  End Class
End Namespace
