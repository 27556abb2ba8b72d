' HighlightFlag gives each aspect a source bit and a target bit. HighlightType chooses the
' highlighting mode.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Flags>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Guid("C0010011-E280-11e2-a2b2-c485081a6f2a")>
Public Enum HighlightFlag As Integer
  SrcCols = 16
  TgtCols = 32
  SrcRows = 64
  TgtRows = 128
  SrcCont = 256
  TgtCont = 512
  SrcVals = 1024
  TgtVals = 2048
  SrcFmts = 4096
  TgtFmts = 8192
  ''' <summary>
  ''' All sums every bit from 16 to 8192. Src combines the source bits, 16+64+256+1024+4096 = 5456,
  ''' and Tgt combines the target bits, 10912.
  ''' </summary>
  All = 16368
  Src = 5456
  Tgt = 10912
End Enum

<TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Guid("C0010011-E281-11e2-a2b2-c485081a6f2a")>
Public Enum HighlightType As Integer
  <XmlEnum("0")> None = 0
  <XmlEnum("1")> Standard = 1
  <XmlEnum("2")> WithReset = 2
End Enum
