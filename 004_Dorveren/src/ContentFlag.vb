' Bit flags selecting comments and names as content kinds. Each member serializes to XML as its
' decimal value, and None clears both.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Dorveren.Converters

<Flags>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Guid("C0010011-E210-11e2-a2b2-c485081a6f2a")>
Public Enum ContentFlag As Integer
  <XmlEnum("0")> None = 0
  <XmlEnum("2")> Comments = 2
  <XmlEnum("4")> Names = 4
End Enum
