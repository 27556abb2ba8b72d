' Compile-time stand-in for the outside control library ActiproSoftware.Shared.Wpf (namespace
' ActiproSoftware.Windows.DocumentManagement), which can't be had here: only the types and members
' Dorveren calls. The recent list is kept and written as the settings default shows it:
' <DocumentReferenceCollection xmlns="http://schemas.actiprosoftware.com/winfx/xaml/shared" />,
' one <DocumentReference Location="..."/> per document.
Imports System.Collections.ObjectModel
Imports System.Xml.Linq

Namespace ActiproSoftware.Windows.DocumentManagement

    Public Interface IDocumentReference
        Property Location As Uri
    End Interface

    Public Class DocumentReference
        Implements IDocumentReference
        Public Sub New()
        End Sub
        Public Sub New(location As Uri)
            Me.Location = location
        End Sub
        Public Property Location As Uri Implements IDocumentReference.Location
    End Class

    Public Class DocumentReferenceCollection
        Inherits ObservableCollection(Of IDocumentReference)

        Public Sub AddRange(items As IEnumerable(Of IDocumentReference))
            For Each doc In items
                Add(doc)
            Next
        End Sub
        ''' <summary>The stand-in notifies each change at once, so there is nothing to defer.</summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
    End Class

    Public Class RecentDocumentManager

        Private Shared ReadOnly ns As XNamespace = "http://schemas.actiprosoftware.com/winfx/xaml/shared"

        Public ReadOnly Property Documents As New DocumentReferenceCollection

        Public ReadOnly Property FilteredDocuments As IEnumerable(Of IDocumentReference)
            Get
                Return Documents
            End Get
        End Property

        Public Function GetDocumentReference(location As Uri) As IDocumentReference
            Return Documents.FirstOrDefault(Function(d) d.Location IsNot Nothing AndAlso d.Location.Equals(location))
        End Function

        ''' <summary>The opened document moves to the top of the list, or is added there.</summary>
        Public Sub NotifyDocumentOpened(location As Uri)
            Dim doc = GetDocumentReference(location)
            If doc IsNot Nothing Then Documents.Remove(doc) Else doc = New DocumentReference(location)
            Documents.Insert(0, doc)
        End Sub

        Public Function Serialize() As String
            Return New XElement(ns + "DocumentReferenceCollection",
                From d In Documents Select New XElement(ns + "DocumentReference", New XAttribute("Location", d.Location.OriginalString))).ToString(SaveOptions.DisableFormatting)
        End Function

        Public Sub Deserialize(data As String)
            Dim root = XElement.Parse(data)
            Documents.Clear()
            For Each el In root.Elements(ns + "DocumentReference")
                Documents.Add(New DocumentReference(New Uri(CStr(el.Attribute("Location")), UriKind.RelativeOrAbsolute)))
            Next
        End Sub
    End Class

End Namespace
