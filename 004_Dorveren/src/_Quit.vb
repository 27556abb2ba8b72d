''' <summary>
''' _Quit holds the answers gathered when quitting, namely whether the user was asked, whether
''' quitting was cancelled, and two undo responses. Its nested enums list the exit, undo and file
''' choices, and each choice carries a Description text for display. The Obsolete attribute makes
''' the compiler warn wherever the class is used.
''' </summary>
<Obsolete>
Class _Quit
  Property Asked As Boolean
  Property Cancelled As Boolean
  Property UndoHL As UndoResponse
  Property UndoOL As UndoResponse

  Shared Sub [Get](trigger As ExitActions)

  End Sub

  Enum ExitActions
    <System.ComponentModel.Description("Leave as is")> None
    <System.ComponentModel.Description("Close Project")> Project
    <System.ComponentModel.Description("Close Synkronier")> Dorveren
    <System.ComponentModel.Description("Close Excel")> Excel
  End Enum

  Enum UndoActions
    <System.ComponentModel.Description("Keep Highlighting and Outlining")> None
    <System.ComponentModel.Description("Undo Highlighting and Outlining")> Undo
  End Enum

  Enum FileActions
    <System.ComponentModel.Description("Leave files open")> None
    <System.ComponentModel.Description("Save and Close files")> Save
    <System.ComponentModel.Description("Discard and Close files")> Close
  End Enum

End Class
