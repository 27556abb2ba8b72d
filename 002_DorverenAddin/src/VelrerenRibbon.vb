' Supplies the Office ribbon callbacks for the add-in. The host first requests the ribbon XML from
' GetCustomUI, then calls OnLoad, which keeps the ribbon handle and subscribes to UI culture
' changes. Label, tip and image callbacks read named resources. OnUICultureChanged uses the stored
' ribbon, so it depends on OnLoad having run, and Unload undoes that subscription.
Imports System.Runtime.InteropServices
Imports System.Threading

<ComVisible(True)>
Public Class VelrerenRibbon
    Implements Microsoft.Office.Core.IRibbonExtensibility

    Friend _ribbon As Microsoft.Office.Core.IRibbonUI

    <ComVisible(False)>
    Sub GoHome()
        Try
            ' Late-bound call whose exceptions are ignored, so switching to the Home tab is best
            ' effort.
            CallByName(_ribbon, "ActivateTabMso", CallType.Method, "TabHome")
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub Unload()
        RemoveHandler Dorveren.Wpf.Localization.CultureManager.UICultureChanged, AddressOf OnUICultureChanged
        _ribbon = Nothing
    End Sub

    Private Sub OnUICultureChanged(sender As Object, e As EventArgs)
        ' The new culture goes onto this thread, so the label callbacks that the invalidated
        ' controls trigger read resources in the new language.
        Thread.CurrentThread.CurrentUICulture = My.Application.UICulture
        _ribbon.InvalidateControl("GroupDorveren")
        _ribbon.InvalidateControl("ButtonDorveren11")
    End Sub

    Public Function LoadImage(ByVal imageName As String) As Object
        Select Case imageName.ToLower
            ' The name is lowercased before matching, so "Velreren11" also matches; any other name
            ' returns Nothing.
            Case "velreren11" : Return CType(Dorveren.Application.GetNamedResourceObject("velreren11"), System.Drawing.Image)
        End Select
        Return Nothing
    End Function

    Public Sub OnLoad(ByVal ribbon As Microsoft.Office.Core.IRibbonUI)
        _ribbon = ribbon
        AddHandler Dorveren.Wpf.Localization.CultureManager.UICultureChanged, AddressOf OnUICultureChanged
    End Sub

    Public Sub OnAction(ByVal control As Microsoft.Office.Core.IRibbonControl)
        GoHome()
        ' Pending window messages are processed here, so the tab switch can complete before
        ' UI.Show runs.
        System.Windows.Forms.Application.DoEvents()
        UI.Show()
    End Sub

    Public Sub OnBackStageShow(ByVal contextObject As Object)
        UI.IsBackStageVisible = True
    End Sub

    Public Sub OnBackstageHide(ByVal contextObject As Object)
        UI.IsBackStageVisible = False
    End Sub

    Public Function GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Select Case control.Id
            Case "GroupDorveren" : Return Dorveren.Application.GetNamedResource("Ribbon_Group")
            Case "ButtonDorveren11" : Return My.Application.Info.ProductName
        End Select
        ' Unknown ids get a visible placeholder label instead of an error.
        Return "todo:" & control.Id
    End Function

    Public Function GetVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function

    Public Function GetCustomUI(ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        ' Val reads the leading number of the version string, so "12.0" gives 12 and selects the
        ' old XML, while "16.0" selects the new.
        If Val(Globals.ThisAddIn.Application.Version) <= 12 Then
            Return My.Resources.customUI_old
        Else
            Return My.Resources.customUI_new
        End If
    End Function

    Public Function GetScreentip(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return My.Application.Info.ProductName
    End Function

    Public Function GetSupertip(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return Dorveren.Application.GetNamedResource("Ribbon_Supertip")
    End Function

End Class
