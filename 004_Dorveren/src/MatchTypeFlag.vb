Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

#Region "CompareRows classes"

<Guid("C0010011-E400-11e2-a2b2-c485081a6f2a")>
Public Enum MatchType As Integer
  ''' <summary>
  ''' Each First member is the negation of its All counterpart (FirstByIndex = -2, AllByIndex = 2),
  ''' with Manual at 0 between them.
  ''' </summary>
  <XmlEnum("-3")> FirstByCodeName = -3
  <XmlEnum("-2")> FirstByIndex = -2
  <XmlEnum("-1")> FirstByName = -1
  <XmlEnum("0")> Manual = 0
  <XmlEnum("1")> AllByName = 1
  <XmlEnum("2")> AllByIndex = 2
  <XmlEnum("3")> AllByCodeName = 3
End Enum

<Guid("C0010011-E410-11e2-a2b2-c485081a6f2a")>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Flags>
Public Enum MatchIncludeFlag As Integer
  ''' <summary>
  ''' None is the empty combination; the other bits combine, e.g. EmptySheets Or HiddenSheets = 5.
  ''' </summary>
  <XmlEnum("0")> None = 0
  <XmlEnum("1")> EmptySheets = 1
  <XmlEnum("2")> ProtectedSheets = 2
  <XmlEnum("4")> HiddenSheets = 4
End Enum

#End Region
