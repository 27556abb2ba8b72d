Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Licensing

''' <summary>
''' The nodes (computers or users) of the viewed key, edited here and written back to the licence
''' data by SaveToData.
''' </summary>
<ComVisible(False), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
Public Class LicenseNodes
    Inherits ObservableCollectionEnhanced(Of NodeItem)

    Private ReadOnly view As LicenseView

    Friend Sub New(view As LicenseView)
        Me.view = view
    End Sub

    Public Sub ReadFromData()
        Clear()
        If view.Key IsNot Nothing Then AddRange(view.Lic.Data.Nodes.Where(Function(n) n.keyID = view.Key.ID).ToList)
    End Sub

    Public Sub SaveToData()
        With view.Lic.Data.Nodes
            .RemoveAll(Function(n) n.keyID = view.Key.ID)
            .AddRange(Me)
        End With
        IsDirty = False
    End Sub

    Public Sub ReplaceAll(items As IEnumerable(Of NodeItem))
        Clear()
        AddRange(items.ToList)
    End Sub

    ''' <summary>
    ''' Adds this user (per-user keys) or this computer as a node of the key and writes it to the
    ''' data. False when it is unknown, already listed or every node of the key is taken.
    ''' </summary>
    Public Function AddCurrent() As Boolean
        Dim nodeId = If(view.IsNetworkPerUser, view.Lic.Client.User, view.Lic.Client.Mach)
        If String.IsNullOrEmpty(nodeId) OrElse Count >= view.NumNodes OrElse Me.Any(Function(n) n.nodeID = nodeId) Then Return False
        Add(New NodeItem(view.Key.ID, nodeId, ""))
        SaveToData()
        Return True
    End Function

End Class

End Namespace
