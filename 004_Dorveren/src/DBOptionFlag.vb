Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Dorveren.Converters

''' <summary>
''' Values are distinct powers of two so options combine bitwise, e.g. Sort Or Group = 6, serialized
''' by number.
''' </summary>
<Flags>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Guid("C0010011-E520-11e2-a2b2-c485081a6f2a")>
Public Enum DBOptionFlag As Integer
  <XmlEnum("1")> RelaxedKeys = 1
  <XmlEnum("2")> Sort = 2
  <XmlEnum("4")> Group = 4
  <XmlEnum("8")> AddID = 8
End Enum
