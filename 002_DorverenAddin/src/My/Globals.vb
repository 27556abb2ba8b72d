Namespace My
<HideModuleName(), Global.System.Runtime.InteropServices.ComVisible(False)> _
Friend Module Globals

  ''' <summary>
  ''' Nothing until ThisAddIn.InitializeDorveren sets it on startup or automation request.
  ''' </summary>
  Private _Dorveren As Dorveren.Application
  Public Property Dorveren() As Dorveren.Application
    Get
      Return _Dorveren
    End Get
    Set(ByVal value As Dorveren.Application)
      _Dorveren = value
    End Set
  End Property

End Module
End Namespace
