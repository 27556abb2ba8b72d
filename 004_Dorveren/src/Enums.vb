' Internal character constants sit alongside option enums. Each public enum has a resource-based
' type converter, and most fix their XML form as a number through XmlEnumAttribute, so renaming a
' member leaves saved values readable. HideModuleName lets the constants be used without naming
' the module.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<ComVisible(False)>
Friend Enum DataProperty As Byte
  Value
  Value2
  FormulaA1
  FormulaA1Local
  FormulaRC
  FormulaRCLocal
End Enum

<HideModuleName>
<ComVisible(False)>
Friend Module Enums
  Public Const sySPACE As Char = " "c
  ''' <summary>
  ''' Character 160 is the non-breaking space, kept distinct from the plain space above.
  ''' </summary>
  Public Const syNBSPACE As Char = ChrW(160)
  Public Const syNULL As Char = "@"c
  Public Const syELLIPSE As Char = "…"c
  Public Const syLINEFEED As Char = "↵"c
  Public Const syIDFML As String = "="
  ''' <summary>
  ''' syIDSTR holds the same character as syNULL, so the two cannot be told apart by value alone.
  ''' </summary>
  Public Const syIDSTR As String = "@"
  Public Const syIDEQL As String = "≈"
End Module

<ComVisible(False)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum ExecuteStage As Integer
  Init
  Link
  CompareContent
  CompareFormats
  Report
  Highlight
  Outline
  Complete
End Enum
<ComVisible(False)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum ExecuteScope As Integer
  <XmlEnumAttribute("0")> All
  <XmlEnumAttribute("1")> Active
End Enum
<ComVisible(False)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum ProtectionStatus As Integer
  <XmlEnumAttribute("0")> NotProtected = 0
  <XmlEnumAttribute("1")> IsProtected = 1
  ''' <summary>
  ''' IsUnprotected is -1, a third state beside NotProtected's 0 and IsProtected's 1.
  ''' </summary>
  <XmlEnumAttribute("-1")> IsUnprotected = -1
End Enum
<ComVisible(False)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum MatchScope As Integer
  <XmlEnumAttribute("0")> None
  <XmlEnumAttribute("1")> All
  <XmlEnumAttribute("2")> First
End Enum
<ComVisible(False)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum MatchProperty As Integer
  <XmlEnumAttribute("0")> Name
  <XmlEnumAttribute("1")> Index
  <XmlEnumAttribute("2")> CodeName
End Enum
<ComVisible(False)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum FilterSyntax As Integer
  <XmlEnumAttribute("0")> RegEx
  ''' <summary>
  ''' Like is bracketed because it is a Visual Basic keyword; New and Open below are bracketed for
  ''' the same reason.
  ''' </summary>
  <XmlEnumAttribute("1")> [Like]
End Enum
<ComVisible(False)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum OpenOnStart As Integer
  <XmlEnumAttribute("0")> [New]
  <XmlEnumAttribute("1")> [Open]
  <XmlEnumAttribute("2")> Last
End Enum
