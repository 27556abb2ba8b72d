Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' One worksheet of one side, as listed in the sheet combos and used by the matcher.
''' </summary>
<ComVisible(False)>
Public Class SheetSide

    Private ReadOnly _project As Project
    Private ReadOnly _side As SideID
    Private ReadOnly _wks As Excel.Worksheet
    Private ReadOnly _name As String
    Private ReadOnly _index As Integer
    Private ReadOnly _codeName As String

    Public Sub New(project As Project, side As SideID, wks As Excel.Worksheet)
        _project = project
        _side = side
        _wks = wks
        _name = wks.Name
        _index = wks.Index
        _codeName = wks.CodeName
    End Sub

    Public ReadOnly Property Side As SideID
        Get
            Return _side
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>The 1-based sheet index; 0 is never a sheet.</summary>
    Public ReadOnly Property Index As Integer
        Get
            Return _index
        End Get
    End Property

    Public ReadOnly Property CodeName As String
        Get
            Return _codeName
        End Get
    End Property

    Public ReadOnly Property Worksheet As Excel.Worksheet
        Get
            Return _wks
        End Get
    End Property

    Public ReadOnly Property IsHidden As Boolean
        Get
            Return _wks.Visible <> Excel.XlSheetVisibility.xlSheetVisible
        End Get
    End Property

    Public ReadOnly Property IsProtected As Boolean
        Get
            Return _wks.ProtectContents
        End Get
    End Property

    ''' <summary>True when the sheet has no value, formula or comment in any cell.</summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Dim used As Excel.Range = _wks.UsedRange
            If used.CountLarge > 1 Then Return False
            Return used.Formula Is Nothing OrElse CStr(used.Formula).Length = 0
        End Get
    End Property

    ''' <summary>Left out of automatic matching: empty, protected or hidden, unless MatchInclude names it.</summary>
    Public ReadOnly Property IsExcluded As Boolean
        Get
            Dim inc As MatchIncludeFlag = If(_project?.Pairs?.MatchInclude, MatchIncludeFlag.None)
            If IsHidden AndAlso Not inc.HasFlag(MatchIncludeFlag.HiddenSheets) Then Return True
            If IsProtected AndAlso Not inc.HasFlag(MatchIncludeFlag.ProtectedSheets) Then Return True
            If IsEmpty AndAlso Not inc.HasFlag(MatchIncludeFlag.EmptySheets) Then Return True
            Return False
        End Get
    End Property

    ''' <summary>A pair of the project already uses this sheet on its side.</summary>
    Public ReadOnly Property IsPaired As Boolean
        Get
            If _project Is Nothing Then Return False
            Return _project.Pairs.Any(Function(p) p(_side).SheetName.Equals(_name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _name
    End Function

End Class
