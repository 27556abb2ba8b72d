' WPF application object whose constructor loads its markup-generated setup, then removes some
' default key input and initializes themes.
#Region " Imports "

Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows

#End Region

#Region " Code "

Namespace Wpf
''' --------------------------------------------------------------------------------
''' <summary>
''' Application code.
''' </summary>
''' ----------------------------------------------------------------------------------------------------
<ComVisible(False)>
Friend Class Application
    Inherits System.Windows.Application

#Region " Construction "

    ''' <summary>
    ''' Order matters here: both calls run after InitializeComponent, so they act on the application
    ''' as already built from its markup.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' Disable some keys that produce no output
        Commands.UnregisterDefaultInput()

        ' Initialize themes
        Themes.Initialize()
    End Sub

#End Region

End Class

End Namespace
#End Region
