' Applies the license theme, picks a font by UI language, and sets the window's owner and startup
' position so it opens centered over that owner or over the screen.
Option Strict On
Option Explicit On

Imports Dorveren.Excel
Imports System.Windows
Imports System.Windows.Interop
Imports ActiproSoftware.Windows.Themes

Namespace Wpf
Friend Class LicenseWindow

#Region "CONSTRUCTORS"
  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    ThemeManager.SetTheme(Me, "LicenseWhite")
    If My.Application.UICulture.TwoLetterISOLanguageName = "ja" Then
      Me.FontFamily = New System.Windows.Media.FontFamily("Meiryo UI")
    Else
      If Me.FontFamily.Source <> "Segoe UI" Then Me.FontFamily = New System.Windows.Media.FontFamily("Segoe UI")
    End If

    If xl.IsMDI Then
      Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
      Dim hwd As New WindowInteropHelper(Me)
      ' Creates the native window handle before the window is shown, so a Win32 owner handle can
      ' be assigned.
      hwd.EnsureHandle()
      hwd.Owner = xl.Handle
    Else
      Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
      Me.Owner = Wnd
    End If
  End Sub
#End Region

End Class
End Namespace
