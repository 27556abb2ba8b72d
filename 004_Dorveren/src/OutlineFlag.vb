' Bit flags for outlining, with Enabled as bit 1 and each row or column category on its own power
' of two.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Flags>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Guid("C0010011-E283-11e2-a2b2-c485081a6f2a")>
Public Enum OutlineFlag As Integer
  <XmlEnum("0")> None = 0
  <XmlEnum("1")> Enabled = 1
  <XmlEnum("2")> IdenticalRows = 2
  <XmlEnum("4")> DifferentRows = 4
  <XmlEnum("8")> MissingRows = 8
  <XmlEnum("16")> DuplicateRows = 16
  <XmlEnum("32")> MissingCols = 32
End Enum
