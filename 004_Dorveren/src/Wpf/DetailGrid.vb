Imports System.Windows.Controls

Namespace Wpf

  ''' <summary>
  ''' The results' detail grid, for the row-detail templates that need the grid they are shown
  ''' in. ResultControl sets it when it is created.
  ''' </summary>
  <Runtime.InteropServices.ComVisible(False)>
  Friend NotInheritable Class DetailGrid

    Private Sub New()
    End Sub

    Public Shared Property ParentGrid As DataGrid

  End Class

End Namespace
