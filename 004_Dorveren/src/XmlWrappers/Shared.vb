Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Namespace XmlWrappers
  ' ---------------------------------- + -----------------------------------
  '   I H E L P E R   I C L A S S E S
  ' ---------------------------------- + -----------------------------------

  <XmlRoot("Dorveren")> <ComVisible(False)> _
  <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
  Public Class ProjectRoot
    ''' <summary>
    ''' Written as a child element of the Dorveren root. It is a public field because
    ''' XmlSerializer writes only public members.
    ''' </summary>
    Public Project As Project
  End Class

  <XmlRoot("Files")> <ComVisible(False)> _
  <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
  Public Class Files
    ''' <summary>
    ''' Serialised as the FileName0 and FileName1 child elements under Files.
    ''' </summary>
    Public FileName0 As String
    Public FileName1 As String
  End Class

End Namespace
