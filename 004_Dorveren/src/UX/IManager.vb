' Contract for a WPF UI manager that exposes its top element, project control and open state, plus
' init, shutdown, show, hide, focus and arrange operations.
Imports System.Runtime.InteropServices
Imports System.Windows

Namespace UX

  <ComVisible(False)>
  Interface IManager
    ReadOnly Property TopElement As FrameworkElement
    ReadOnly Property PrjControl As Wpf.ProjectControl
    ReadOnly Property IsOpen     As Boolean
  
    Sub Init()
    Sub Shutdown()
      
    Sub Show()
    Sub Hide()
    Sub Focus()
    Sub Arrange()
  End Interface

End Namespace
