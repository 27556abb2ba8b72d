Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Dorveren.Converters

<Flags>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Guid("C0010011-E220-11e2-a2b2-c485081a6f2a")>
Public Enum FormatFlag As Integer
  <XmlEnum("0")> None = 0
  ''' <summary>
  ''' Enabled is bit 1, apart from the format aspects. All flags together make 127.
  ''' </summary>
  <XmlEnum("1")> Enabled = 1
  <XmlEnum("2")> Number = 2
  <XmlEnum("4")> Alignment = 4
  <XmlEnum("8")> Font = 8
  <XmlEnum("16")> Border = 16
  <XmlEnum("32")> Pattern = 32
  <XmlEnum("64")> Protection = 64
  ''' <summary>
  ''' Active names the Enabled bit, which the reports mask out before naming the aspects.
  ''' </summary>
  <XmlIgnore> Active = Enabled
End Enum
