Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Sf = Dorveren.Interop.guids

<Guid(Sf.cSettings)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(_IVelrerenSettings))>
<Description(Sf.dSettings)>
<XmlRoot("Settings")>
Public Class Settings
    Inherits ObservableBase
    Implements _IVelrerenSettings

    Public Sub New()
        MyBase.New
    End Sub

#Region " Compare "
    Private _Contents As ContentFlag
    Public Property Contents As ContentFlag Implements _IVelrerenSettings.Contents
        Get
            Return _Contents
        End Get
        Set(value As ContentFlag)
            If _Contents <> value Then _Contents = value : OnPropertyChanged()
        End Set
    End Property

    Private _Formats As FormatFlag
    Public Property Formats As FormatFlag Implements _IVelrerenSettings.Formats
        Get
            Return _Formats
        End Get
        Set(value As FormatFlag)
            If _Formats <> value Then
                _Formats = value
                OnPropertyChanged()
                OnPropertyChanged(NameOf(FormatIsActive))
            End If
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property FormatIsActive As Boolean
        Get
            Return Formats.HasFlag(FormatFlag.Enabled)
        End Get
    End Property
#End Region

#Region " Filter "
    Private _Filters As FilterFlag
    Public Property Filters As FilterFlag Implements _IVelrerenSettings.Filters
        Get
            Return _Filters
        End Get
        Set(value As FilterFlag)
            If _Filters <> value Then
                _Filters = value
                OnPropertyChanged()
                OnPropertyChanged(NameOf(FilterIsActive))
            End If
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property FilterIsActive As Boolean
        Get
            Return Filters.HasFlag(FilterFlag.Enabled)
        End Get
    End Property

    Private _FilterTolerance As Double
    Public Property FilterTolerance As Double Implements _IVelrerenSettings.FilterTolerance
        Get
            Return _FilterTolerance
        End Get
        Set(value As Double)
            If _FilterTolerance <> value Then _FilterTolerance = value : OnPropertyChanged()
        End Set
    End Property

    Private _FilterPattern As String = ""
    ''' <summary>
    ''' Never Nothing: ResultDiff reads its Length.
    ''' </summary>
    Public Property FilterPattern As String
        Get
            Return _FilterPattern
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If _FilterPattern <> value Then _FilterPattern = value : OnPropertyChanged()
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property Equivalents As New Equivalents

    ''' <summary>
    ''' The text form of Equivalents ("A,B;C,D"). Equivalents.Data adds to the list, so it is
    ''' cleared first.
    ''' </summary>
    Public Property FilterEquivalents As String Implements _IVelrerenSettings.FilterEquivalents
        Get
            Return Equivalents.Data
        End Get
        Set(value As String)
            If FilterEquivalents = If(value, "") Then Exit Property
            Equivalents.Clear()
            Equivalents.Data = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The XML report writes the pattern and equivalents only while the filter is on.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property XMLFilterPattern As String
        Get
            Return If(FilterIsActive, FilterPattern, "")
        End Get
    End Property

    <XmlIgnore>
    Public ReadOnly Property XMLFilterEquivalents As String
        Get
            Return If(FilterIsActive, FilterEquivalents, "")
        End Get
    End Property
#End Region

#Region " Show "
    Private _Highlight As HighlightType
    <XmlElement("HighlightType")>
    Public Property Highlight As HighlightType Implements _IVelrerenSettings.Highlight
        Get
            Return _Highlight
        End Get
        Set(value As HighlightType)
            If _Highlight <> value Then _Highlight = value : OnPropertyChanged()
        End Set
    End Property

    Private _Report As ReportType
    ''' <summary>A negative value selects the report of its absolute value, skipped when nothing differs.</summary>
    <XmlIgnore>
    Public Property Report As ReportType Implements _IVelrerenSettings.Report
        Get
            Return _Report
        End Get
        Set(value As ReportType)
            If _Report <> value Then _Report = value : OnPropertyChanged()
        End Set
    End Property

    ''' <summary>Report written as its number, as the negative values have no XmlEnum.</summary>
    <XmlElement("Report"), EditorBrowsable(EditorBrowsableState.Never)>
    Public Property ReportCode As Integer
        Get
            Return _Report
        End Get
        Set(value As Integer)
            Report = CType(value, ReportType)
        End Set
    End Property

    Private _Outline As OutlineFlag
    Public Property Outline As OutlineFlag Implements _IVelrerenSettings.Outline
        Get
            Return _Outline
        End Get
        Set(value As OutlineFlag)
            If _Outline <> value Then
                _Outline = value
                OnPropertyChanged()
                OnPropertyChanged(NameOf(OutlineIsActive))
                OnPropertyChanged("Item[]")
            End If
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property OutlineIsActive As Boolean
        Get
            Return Outline.HasFlag(OutlineFlag.Enabled)
        End Get
    End Property

    ''' <summary>
    ''' One Outline bit, as the ribbon's check boxes show and toggle it.
    ''' </summary>
    <XmlIgnore>
    Default Public Property Item(flag As OutlineFlag) As Boolean
        Get
            Return flag <> OutlineFlag.None AndAlso (Outline And flag) = flag
        End Get
        Set(value As Boolean)
            Outline = If(value, Outline Or flag, Outline And Not flag)
        End Set
    End Property
#End Region

#Region " Clear, Clone, Load, Save "
    ''' <summary>
    ''' Zeroes every setting: nothing compared beyond values, no filter, no highlight, report or
    ''' outline.
    ''' </summary>
    Public Sub Clear() Implements _IVelrerenSettings.Clear
        Contents = ContentFlag.None
        Formats = FormatFlag.None
        Filters = FilterFlag.None
        FilterTolerance = 0
        FilterPattern = ""
        FilterEquivalents = ""
        Highlight = HighlightType.None
        Report = ReportType.None
        Outline = OutlineFlag.None
    End Sub

    ''' <summary>
    ''' Copies every value of other; the Equivalents list is copied, not shared.
    ''' </summary>
    Public Sub CloneFrom(other As Settings)
        If other Is Nothing OrElse other Is Me Then Exit Sub
        Contents = other.Contents
        Formats = other.Formats
        Filters = other.Filters
        FilterTolerance = other.FilterTolerance
        FilterPattern = other.FilterPattern
        FilterEquivalents = other.FilterEquivalents
        Highlight = other.Highlight
        Report = other.Report
        Outline = other.Outline
    End Sub

    Private Shared ReadOnly _xs As New XmlSerializer(GetType(Settings))

    Public Function ToXml() As String
        Dim sb As New Text.StringBuilder(512)
        Using w = XMLAuthor(sb, False)
            _xs.Serialize(w, Me, XMLEmptyNameSpace)
        End Using
        Return sb.ToString
    End Function

    Public Shared Function FromXml(xml As String) As Settings
        Using r As New IO.StringReader(xml)
            Return CType(_xs.Deserialize(r), Settings)
        End Using
    End Function

    ''' <summary>
    ''' Takes the settings from xml, or with Nothing from the saved defaults
    ''' (My.Settings.ProjectSettings). Unreadable XML leaves the settings as they are.
    ''' </summary>
    Public Sub Load(xml As String)
        If xml Is Nothing Then xml = My.Settings.ProjectSettings
        If String.IsNullOrWhiteSpace(xml) Then Exit Sub
        Try
            CloneFrom(FromXml(xml))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Stores these settings as the defaults of new projects.
    ''' </summary>
    Public Sub Save()
        My.Settings.ProjectSettings = ToXml()
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Puts the stored defaults back to the factory ones and applies them.
    ''' </summary>
    Public Sub Reset()
        My.Settings.ResetValue(NameOf(My.Settings.ProjectSettings))
        My.Settings.Save()
        Clear()
        Load(Nothing)
    End Sub
#End Region

#Region " MatchType "
    ''' <summary>
    ''' Manual (0) for no scope; All gives 1 + property, First gives -(1 + property).
    ''' </summary>
    Public Shared Function GetMatchType(scope As MatchScope, prop As MatchProperty) As MatchType
        Select Case scope
            Case MatchScope.All : Return CType(1 + prop, MatchType)
            Case MatchScope.First : Return CType(-(1 + prop), MatchType)
            Case Else : Return MatchType.Manual
        End Select
    End Function

    Public Shared Function GetMatchScope(t As MatchType) As MatchScope
        Select Case Math.Sign(CInt(t))
            Case 1 : Return MatchScope.All
            Case -1 : Return MatchScope.First
            Case Else : Return MatchScope.None
        End Select
    End Function

    ''' <summary>
    ''' Manual has no property of its own and gives Name.
    ''' </summary>
    Public Shared Function GetMatchProperty(t As MatchType) As MatchProperty
        If t = MatchType.Manual Then Return MatchProperty.Name
        Return CType(Math.Abs(CInt(t)) - 1, MatchProperty)
    End Function
#End Region

End Class
