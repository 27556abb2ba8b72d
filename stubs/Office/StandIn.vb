' Stand-in for the outside assembly office, which can't be had here: it holds
' only the types and members that Dorveren calls (see the README, "stubs/").
' This file stands in for Microsoft.Office.Core: ribbon interfaces, command bars, document properties,
' the file dialog, language settings and the Office enums. There is no screen, so nothing is shown.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoCTrue = 1
        msoTriStateToggle = -3
        msoTriStateMixed = -2
    End Enum

    Public Enum MsoCTPDockPosition
        msoCTPDockPositionLeft = 0
        msoCTPDockPositionTop = 1
        msoCTPDockPositionRight = 2
        msoCTPDockPositionBottom = 3
        msoCTPDockPositionFloating = 4
    End Enum

    Public Enum MsoCTPDockPositionRestrict
        msoCTPDockPositionRestrictNone = 0
        msoCTPDockPositionRestrictNoChange = 1
        msoCTPDockPositionRestrictNoHorizontal = 2
        msoCTPDockPositionRestrictNoVertical = 3
    End Enum

    Public Enum MsoAutoShapeType
        msoShapeRectangle = 1
        msoShapeRoundedRectangle = 5
    End Enum

    Public Enum MsoAppLanguageID
        msoLanguageIDInstall = 1
        msoLanguageIDUI = 2
        msoLanguageIDHelp = 3
        msoLanguageIDExeMode = 4
        msoLanguageIDUIPrevious = 5
    End Enum

    Public Enum MsoFileDialogType
        msoFileDialogOpen = 1
        msoFileDialogSaveAs = 2
        msoFileDialogFilePicker = 3
        msoFileDialogFolderPicker = 4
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
        Implements IEnumerable
        Private ReadOnly _bars As New List(Of CommandBar)

        Public Function GetEnabledMso(idMso As String) As Boolean
            Return True
        End Function

        ''' <summary>A task pane's floating bar is found by its title; it is made on first ask.</summary>
        Default Public ReadOnly Property Item(Index As Object) As CommandBar
            Get
                If TypeOf Index Is Integer Then Return _bars(CInt(Index) - 1)
                Dim bar = _bars.FirstOrDefault(Function(b) b.Name = CStr(Index))
                If bar Is Nothing Then
                    bar = New CommandBar(CStr(Index))
                    _bars.Add(bar)
                End If
                Return bar
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _bars.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _bars.GetEnumerator()
        End Function
    End Class

    Public Class CommandBar
        Public Sub New(name As String)
            Me.Name = name
            Controls = New CommandBarControls(Me)
        End Sub
        Public ReadOnly Property Name As String
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 300
        Public Property Height As Integer = 600
        Public Property Visible As Boolean = True
        Public ReadOnly Property Controls As CommandBarControls
    End Class

    Public Class CommandBarControls
        Private ReadOnly _controls As New List(Of CommandBarControl)
        Public Sub New(bar As CommandBar)
            _controls.Add(New CommandBarControl(bar))
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As CommandBarControl
            Get
                Return _controls(CInt(Index) - 1)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return _controls.Count
            End Get
        End Property
    End Class

    Public Class CommandBarControl
        Public Sub New(bar As CommandBar)
            Parent = bar
        End Sub
        Public ReadOnly Property Parent As CommandBar
        ''' <summary>No screen here: focus is only noted.</summary>
        Public Sub SetFocus()
            HasFocus = True
        End Sub
        Public Property HasFocus As Boolean
    End Class

    ''' <summary>A workbook's built-in document properties, by name.</summary>
    Public Class DocumentProperties
        Implements IEnumerable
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
            If TypeOf Index Is Integer OrElse TypeOf Index Is Short Then Return _props(CInt(Index) - 1)
            Dim p = _props.FirstOrDefault(Function(e) String.Equals(e.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            If p Is Nothing Then Throw New ArgumentException("Invalid procedure call or argument", NameOf(Index))
            Return p
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _props.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _props.GetEnumerator()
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
        Public Sub New(type As MsoFileDialogType)
            DialogType = type
        End Sub
        Public ReadOnly Property DialogType As MsoFileDialogType
        Public Property AllowMultiSelect As Boolean
        Public Property Title As String
        Public Property InitialFileName As String
        Public ReadOnly Property SelectedItems As New FileDialogSelectedItems
        Public Function Show() As Integer
            Return 0
        End Function
    End Class

    Public Class FileDialogSelectedItems
        Inherits List(Of String)
        Default Public Overloads ReadOnly Property Item(Index As Integer) As String
            Get
                Return MyBase.Item(Index - 1)
            End Get
        End Property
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
