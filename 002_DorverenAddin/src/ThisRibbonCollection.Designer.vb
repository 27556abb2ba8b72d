Imports Microsoft.Office.Tools.Ribbon

<System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0")> _
Friend NotInheritable Class ThisRibbonCollection
  Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

  <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
  Friend Sub New(ByVal factory As RibbonFactory)
    MyBase.New(factory)
  End Sub

End Class
