' Provides a WPF adorner decorator that makes sure the application object exists before loading
' its XAML, and binds its DataContext to sy. Once loaded, it switches its host window to software
' rendering when the machine looks virtual, judged from the manufacturer and model that WMI
' reports.
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Resources
Imports System.Windows.Markup

Namespace Wpf
  Friend Class ProjectAdorner : Inherits AdornerDecorator
    Public Sub New()
      EnsureApp() ' trigger app.ctor()
      InitializeComponent()
      DataContext = sy
    End Sub
    Private Sub ProjectAdorner_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      ' The HwndSource exists only once the element sits in a window, which is why this runs on
      ' Loaded. RenderMode then applies to that whole window.
      If ForceSoftwareRendering() Then DirectCast(PresentationSource.FromVisual(Me), HwndSource).CompositionTarget.RenderMode = RenderMode.SoftwareOnly
    End Sub
    Public Function ForceSoftwareRendering() As Boolean
      ' prevent flickering of scroll bars in virtual machines
      If Me.IsVirtual Then Return True
      Return False
    End Function
    Public Function IsModern() As Boolean
      Dim OS As Version = Environment.OSVersion.Version
      ' True for 6.2 and later, which covers Windows 8 onward; 6.1 gives False.
      Return (OS.Major >= 10) OrElse (OS.Major = 6 AndAlso OS.Minor >= 2)
    End Function
    Public Function IsVirtual() As Boolean
      Dim manf As String = String.Empty
      Try
        Using s As New ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem")
          ' If several rows are returned, the last one overwrites the earlier ones.
          For Each w As ManagementBaseObject In s.Get
            manf = w("Manufacturer").ToString & " " & w("Model").ToString
          Next
        End Using
      Catch ex As Exception
        ' Win2k, others
      End Try
      ' When the WMI query fails, manf stays empty and both checks return False. Lower-casing
      ' makes the match case-insensitive.
      manf = manf.ToLowerInvariant
      Return manf.Contains("vmware") OrElse manf.Contains("virtual")
    End Function
  End Class
End Namespace
