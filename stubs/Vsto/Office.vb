' Stand-in for the outside assembly Microsoft.Office.Tools: the members that take types of
' Microsoft.Office.Core (the add-in's ribbon and automation object, a task pane's dock position).
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Tools

    ''' <summary>What Office asks of a loaded add-in: its ribbon and its automation object.</summary>
    Public Interface IAddInExtension
        Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
        Function RequestComAddInAutomationService() As Object
    End Interface

    Partial Public MustInherit Class AddInBase
        Implements IAddInExtension

        Protected Overridable Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
            Return Nothing
        End Function

        Private Function ExtensionCreateRibbonExtensibilityObject() As IRibbonExtensibility Implements IAddInExtension.CreateRibbonExtensibilityObject
            Return CreateRibbonExtensibilityObject()
        End Function

        Private Function ExtensionRequestComAddInAutomationService() As Object Implements IAddInExtension.RequestComAddInAutomationService
            Return RequestComAddInAutomationService()
        End Function
    End Class

    Partial Public Class CustomTaskPane
        Public Property DockPosition As MsoCTPDockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
        Public Property DockPositionRestrict As MsoCTPDockPositionRestrict
    End Class

End Namespace
