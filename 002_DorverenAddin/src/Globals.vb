''' <summary>
''' What VSTO generates for an add-in project: shared access to the add-in and its factory, set by
''' ThisAddIn's constructor and Initialize.
''' </summary>
<System.Diagnostics.DebuggerNonUserCodeAttribute()>
Friend NotInheritable Class Globals

    Private Sub New()
    End Sub

    Friend Shared Property Factory As Microsoft.Office.Tools.Excel.ApplicationFactory

    Friend Shared Property ThisAddIn As ThisAddIn

End Class
