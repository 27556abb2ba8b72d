' DataType serializes as three-letter codes rather than member names. FilterFlag holds filter
' bits, each serialized as its decimal value.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Dorveren.Converters

<ComVisible(False)>
<TypeConverter(GetType(ResourceEnumConverter))>
Public Enum DataType As Byte
  <XmlEnum("nul")> Null
  <XmlEnum("fml")> Formula
  <XmlEnum("txt")> Text
  <XmlEnum("num")> Number
  <XmlEnum("dat")> [Date]
  <XmlEnum("bln")> [Boolean]
End Enum

<Flags>
<TypeConverter(GetType(ResourceEnumConverter))>
<Guid("C0010011-E230-11e2-a2b2-c485081a6f2a")>
Public Enum FilterFlag As Integer
  <XmlEnum("0")> None = 0
  ''' <summary>
  ''' Enabled is bit 1, and Active below shares its value.
  ''' </summary>
  <XmlEnum("1")> Enabled = 1

  <XmlEnum("2")> StringCase = 2
  <XmlEnum("4")> StringSpace = 4

  <XmlEnum("8")> Datatype = 8
  <XmlEnum("16")> Constants = 16
  <XmlEnum("32")> Formulas = 32

  <XmlEnum("64")> HiddenCols = 64
  <XmlEnum("128")> HiddenRows = 128

  ''' <summary>
  ''' SameValues and DiffValues are separate bits, so both can be set together.
  ''' </summary>
  <XmlEnum("256")> SameValues = 256
  <XmlEnum("512")> DiffValues = 512

  <XmlEnum("1024")> RelativeTolerance = 1024
  ''' <summary>
  ''' Active names the Enabled bit, which the reports mask out before naming the filters.
  ''' </summary>
  <XmlIgnore> Active = Enabled
End Enum
