' Licensing outcomes are 32-bit codes: the high word names a category (file, data, host, keys,
' node) by one bit each, and the low word gives the result within it. Within each category the OK
' value has low word 0000. The enum is hidden from COM and from editor browsing.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Namespace Licensing
<ComVisible(False), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public Enum StatusCode

  StatusUnk        = &H00000000

  ''' <summary>
  ''' Error values pair a category's high word with low word FFFF; for example ErrorKeys is 8008
  ''' FFFF.
  ''' </summary>
  ErrorFile        = &H8001FFFF
  ErrorData        = &H8002FFFF
  ErrorHost        = &H8004FFFF
  ErrorKeys        = &H8008FFFF
  ErrorNode        = &H8010FFFF
           
  ''' <summary>
  ''' High word 80FF has all five category bits (01, 02, 04, 08, 10) set together.
  ''' </summary>
  StatusOk         = &H80FF0000

  FileOK           = &H80010000
  FileNotFound     = &H80010001
  FileNotValid     = &H80010002
           
  DataOK           = &H80020000
  DataNotFound     = &H80020001
  DataNotValid     = &H80020002
           
  HostOK           = &H80040000
  HostNotFound     = &H80040001
  HostNotValid     = &H80040002
           
  KeysOK           = &H80080000
           
  ''' <summary>
  ''' Keys codes split the low word again: high byte 01 is registration keys, 02 is activation keys,
  ''' and the low byte is the result.
  ''' </summary>
  RegKeyOK         = &H80080100
  RegKeyNotFound   = &H80080101
  RegKeyInvalidCode= &H80080102
  RegKeyInvalidData= &H80080103
  RegKeyExpired    = &H80080104
           
  ActKeyOK         = &H80080200
  ActKeyNotFound   = &H80080201
  ActKeyInvalidCode= &H80080202
  ActKeyInvalidData= &H80080203
  ActKeyDeactivated= &H80080204
           
  NodeOK           = &H80100000
  NodeNotFound     = &H80100001

End Enum
End Namespace
