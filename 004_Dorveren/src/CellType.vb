' Byte-sized bit flags classifying a cell, where Blank (zero) means no flag is set.
#Region " Imports "

Imports System.Runtime.InteropServices

#End Region

<Flags, ComVisible(False)>
Friend Enum CellType As Byte
  Blank = 0
  Text = 1
  Number = 2
  Merged = 4
  Formula = 8
End Enum
