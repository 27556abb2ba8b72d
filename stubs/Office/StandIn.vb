' Stand-in for the outside assembly office, which can't be had here: it holds
' only the types and members that Dorveren calls (see the README, "stubs/").
' This file stands in for Microsoft.Office.Core: ribbon interfaces, command bars, document properties,
' the file dialog, language settings and the Office enums. There is no screen, so nothing is shown.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    Public Enum MsoCTPDockPosition
        msoCTPDockPositionLeft = 0
        msoCTPDockPositionTop = 1
        msoCTPDockPositionRight = 2
        msoCTPDockPositionBottom = 3
        msoCTPDockPositionFloating = 4
    End Enum

    Public Enum MsoCTPDockPositionRestrict
        msoCTPDockPositionRestrictNoHorizontal = 2
    End Enum

    Public Enum MsoAutoShapeType
        msoShapeRectangle = 1
    End Enum

    Public Enum MsoAppLanguageID
        msoLanguageIDUI = 2
    End Enum

    Public Enum MsoFileDialogType
        msoFileDialogOpen = 1
    End Enum

    <ComVisible(True)>
    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    <ComVisible(True)>
    Public Interface IRibbonUI
        Sub Invalidate()
        Sub InvalidateControl(ControlID As String)
        Sub ActivateTabMso(ControlID As String)
    End Interface

    <ComVisible(True)>
    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
    End Interface

    ''' <summary>The host's command bars; every built-in command counts as enabled.</summary>
    Public Class CommandBars
        Private ReadOnly _bars As New List(Of CommandBar)

        Public Function GetEnabledMso(idMso As String) As Boolean
            Return True
        End Function

        ''' <summary>A task pane's floating bar is found by its title; it is made on first ask.</summary>
        Default Public ReadOnly Property Item(Index As Object) As CommandBar
            Get
                Dim bar = _bars.FirstOrDefault(Function(b) b.Name = CStr(Index))
                If bar Is Nothing Then
                    bar = New CommandBar(CStr(Index))
                    _bars.Add(bar)
                End If
                Return bar
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
        Public Property Left As Integer
        Public Property Top As Integer
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    ''' <summary>A task pane's bar holds one control, the pane's own.</summary>
    Public Class CommandBarControls
        Private ReadOnly _controls As New List(Of CommandBarControl) From {New CommandBarControl}
        Default Public ReadOnly Property Item(Index As Object) As CommandBarControl
            Get
                Return _controls(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class CommandBarControl
        ''' <summary>No screen here: there is nothing to focus.</summary>
        Public Sub SetFocus()
        End Sub
    End Class

    ''' <summary>A workbook's built-in document properties, by name.</summary>
    Public Class DocumentProperties
        Private ReadOnly _props As New List(Of DocumentProperty)

        Public Sub New(ParamArray names() As String)
            For Each n In names
                _props.Add(New DocumentProperty(n))
            Next
        End Sub

        ''' <summary>The setter puts a value straight into the property (Item("Author") = x).</summary>
        Default Public Property Item(Index As Object) As Object
            Get
                Return Find(Index)
            End Get
            Set(value As Object)
                Find(Index).Value = If(TypeOf value Is DocumentProperty, DirectCast(value, DocumentProperty).Value, value)
            End Set
        End Property

        Private Function Find(Index As Object) As DocumentProperty
            Dim p = _props.FirstOrDefault(Function(e) String.Equals(e.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            If p Is Nothing Then Throw New ArgumentException("Invalid procedure call or argument", NameOf(Index))
            Return p
        End Function
    End Class

    Public Class DocumentProperty
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
        Public Property Value As Object
    End Class

    ''' <summary>There is no screen to show a dialog on, so Show always answers 0 (cancelled).</summary>
    Public Class FileDialog
        Public Property AllowMultiSelect As Boolean
        Public ReadOnly Property SelectedItems As New List(Of String)
        Public Function Show() As Integer
            Return 0
        End Function
    End Class

    ''' <summary>Answers as an en-US Office.</summary>
    Public Class LanguageSettings
        Default Public ReadOnly Property LanguageID(Id As MsoAppLanguageID) As Integer
            Get
                Return 1033
            End Get
        End Property
    End Class

End Namespace
