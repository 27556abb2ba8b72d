Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' The project's list of sheet pairs, with the matching options (scope, property, include), the
''' password list and the sheet matcher.
''' </summary>
<ComVisible(False)>
Public Class Pairs
    Inherits ObservableCollectionEnhanced(Of Pair)

    Public Event MatcherSourcesChanged()

    Private ReadOnly _project As Project
    Private ReadOnly _matcher As SheetMatcher

    Friend Sub New(project As Project)
        _project = project
        _matcher = New SheetMatcher(Me)
        AddHandler project.Files.Source.PropertyChanged, AddressOf OnFilePropertyChanged
        AddHandler project.Files.Target.PropertyChanged, AddressOf OnFilePropertyChanged
    End Sub

    Private Sub OnFilePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName <> "Workbook" Then Return
        OnPropertyChanged(If(sender Is _project.Files.Source, NameOf(SourceSheets), NameOf(TargetSheets)))
        RaiseEvent MatcherSourcesChanged()
    End Sub

    Public ReadOnly Property Project As Project
        Get
            Return _project
        End Get
    End Property

    Public ReadOnly Property ActivePair As Pair
        Get
            Return _project.ActivePair
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            Return Count > 0 AndAlso Items.All(Function(p) p.IsValid)
        End Get
    End Property

    Public ReadOnly Property HasDBpairs As Boolean
        Get
            Return Items.Any(Function(p) p.IsDB)
        End Get
    End Property

#Region " Matching options "
    Private _matchScope As MatchScope
    Public Property MatchScope As MatchScope
        Get
            Return _matchScope
        End Get
        Set(value As MatchScope)
            If _matchScope = value Then Exit Property
            _matchScope = value
            OnPropertyChanged()
            OnPropertyChanged(NameOf(MatchType))
            OnPropertyChanged(NameOf(IsManual))
        End Set
    End Property

    Private _matchProperty As MatchProperty
    Public Property MatchProperty As MatchProperty
        Get
            Return _matchProperty
        End Get
        Set(value As MatchProperty)
            If _matchProperty = value Then Exit Property
            _matchProperty = value
            OnPropertyChanged()
            OnPropertyChanged(NameOf(MatchType))
        End Set
    End Property

    Private _matchInclude As MatchIncludeFlag
    Public Property MatchInclude As MatchIncludeFlag
        Get
            Return _matchInclude
        End Get
        Set(value As MatchIncludeFlag)
            If _matchInclude = value Then Exit Property
            _matchInclude = value
            OnPropertyChanged()
            RaiseEvent MatcherSourcesChanged()
        End Set
    End Property

    ''' <summary>MatchScope and MatchProperty in one value (Manual, AllBy*, FirstBy*).</summary>
    Public Property MatchType As MatchType
        Get
            Return Settings.GetMatchType(_matchScope, _matchProperty)
        End Get
        Set(value As MatchType)
            MatchScope = Settings.GetMatchScope(value)
            MatchProperty = Settings.GetMatchProperty(value)
        End Set
    End Property

    ''' <summary>Pairs are chosen by hand (no automatic matching scope).</summary>
    Public ReadOnly Property IsManual As Boolean
        Get
            Return _matchScope = MatchScope.None
        End Get
    End Property

    Private _passwords As New List(Of String)
    Public Property PasswordList As List(Of String)
        Get
            Return _passwords
        End Get
        Set(value As List(Of String))
            _passwords = If(value, New List(Of String))
            OnPropertyChanged()
        End Set
    End Property
#End Region

#Region " Add / Remove "
    ''' <summary>
    ''' Adds a pair of the named sheets. Throws when a sheet is not in its workbook, a range
    ''' address does not resolve, the database keys name no field or the same pair exists.
    ''' </summary>
    Public Overloads Function Add(sheet0 As String, sheet1 As String, range0 As String, range1 As String,
                                  wsOptions As WSOptionFlag, dbKeys As String, dbRow As Integer, dbOptions As DBOptionFlag) As Pair
        If String.IsNullOrWhiteSpace(sheet0) OrElse String.IsNullOrWhiteSpace(sheet1) Then
            Throw New ArgumentException("Both sheet names are required.")
        End If
        Dim p As New Pair(Me, sheet0, sheet1, range0, range1)
        For Each side In {p.Source, p.Target}
            If side.Worksheet Is Nothing Then Throw New ArgumentException($"Sheet '{side.SheetName}' not found in the {If(side.ID = SideID.src, "source", "target")} workbook.")
            If side.Range Is Nothing Then Throw New ArgumentException($"Range '{side.RangeAddr}' of sheet '{side.SheetName}' is not valid.")
        Next
        If Items.Any(Function(e) e.Source.SheetName.Equals(p.Source.SheetName, StringComparison.OrdinalIgnoreCase) AndAlso
                                 e.Target.SheetName.Equals(p.Target.SheetName, StringComparison.OrdinalIgnoreCase) AndAlso
                                 e.Source.RangeAddr = p.Source.RangeAddr AndAlso e.Target.RangeAddr = p.Target.RangeAddr) Then
            Throw New ArgumentException($"The pair {p} exists already.")
        End If
        p.WSOptions = wsOptions
        p.DBRow = dbRow
        p.DBOptions = dbOptions
        If Not String.IsNullOrWhiteSpace(dbKeys) Then
            p.DBKeys = dbKeys
            If p.DBPrim.Count = 0 Then Throw New ArgumentException($"The key fields '{dbKeys}' are not fields of {p.Source}.")
        End If
        Add(p)
        Return p
    End Function

    ''' <summary>
    ''' Adds the pairs the matcher finds by MatchScope, MatchProperty and MatchInclude, skipping
    ''' sheets already paired. Under MatchScope None nothing is added.
    ''' </summary>
    Public Sub AddMatched()
        If _matchScope = MatchScope.None Then Exit Sub
        For Each m In _matcher.Matched(_matchScope, _matchProperty).ToList
            If Items.Any(Function(e) e.Source.SheetName.Equals(m.Source, StringComparison.OrdinalIgnoreCase) OrElse
                                     e.Target.SheetName.Equals(m.Target, StringComparison.OrdinalIgnoreCase)) Then Continue For
            Try
                Add(m.Source, m.Target, Nothing, Nothing, WorksheetOptions.NotSet, Nothing, 0, DatabaseOptions.NotSet)
            Catch ex As ArgumentException
            End Try
        Next
    End Sub

    ''' <summary>Removes all pairs; with unload the pairs' sheets and ranges are released first.</summary>
    Public Overloads Sub Clear(unload As Boolean)
        If unload Then UnloadObjects()
        If _project.ActivePair IsNot Nothing Then _project.ActivePair = Nothing
        For Each p In Items.ToList
            p.Dispose()
        Next
        MyBase.Clear()
    End Sub

    Friend Sub UnloadObjects()
        For Each p In Items
            p.UnloadObjects()
        Next
    End Sub

    ''' <summary>
    ''' Unprotects the protected sheets of pair (all pairs when Nothing) with password, or with the
    ''' PasswordList when password is Nothing. A password that unprotects a sheet joins the list.
    ''' Returns True when a given password unprotected a sheet, or (without one) when no pair
    ''' sheet stays protected.
    ''' </summary>
    Public Function VerifyProtection(pair As Pair, password As String) As Boolean
        Dim todo = If(pair Is Nothing, Items.ToList, {pair}.ToList)
        Dim pws As IEnumerable(Of String) = If(password Is Nothing, _passwords, {password})
        Dim used As Boolean = False
        For Each p In todo
            For Each side In {p.Source, p.Target}
                If side.ProtectionStatus <> ProtectionStatus.IsProtected Then Continue For
                If side.Unprotect(pws) AndAlso password IsNot Nothing Then used = True
            Next
        Next
        If password IsNot Nothing Then
            If used AndAlso Not _passwords.Contains(password) Then _passwords.Add(password)
            Return used
        End If
        Return Not todo.Any(Function(p) p.Source.ProtectionStatus = ProtectionStatus.IsProtected OrElse p.Target.ProtectionStatus = ProtectionStatus.IsProtected)
    End Function
#End Region

#Region " Matcher "
    Friend ReadOnly Property matcher As SheetMatcher
        Get
            Return _matcher
        End Get
    End Property

    ''' <summary>The sheets of the source workbook, as the select page's sheet combo lists them.</summary>
    Public ReadOnly Property SourceSheets As List(Of SheetSide)
        Get
            Return _project.Files.Source.SheetList
        End Get
    End Property

    Public ReadOnly Property TargetSheets As List(Of SheetSide)
        Get
            Return _project.Files.Target.SheetList
        End Get
    End Property

    Public ReadOnly Property SourceUnmatched As List(Of SheetSide)
        Get
            Return _matcher.Unmatched(SideID.src).ToList
        End Get
    End Property

    Public ReadOnly Property TargetUnmatched As List(Of SheetSide)
        Get
            Return _matcher.Unmatched(SideID.tgt).ToList
        End Get
    End Property

    ''' <summary>Two sheet names matched by the matcher.</summary>
    <ComVisible(False)>
    Friend Class SheetMatch
        Friend ReadOnly Property Source As String
        Friend ReadOnly Property Target As String
        Friend Sub New(src As String, tgt As String)
            Source = src
            Target = tgt
        End Sub
    End Class

    ''' <summary>Matches the sheets of both workbooks by name, index or code name.</summary>
    <ComVisible(False)>
    Friend Class SheetMatcher
        Private ReadOnly _pairs As Pairs

        Friend Sub New(pairs As Pairs)
            _pairs = pairs
        End Sub

        Private Function Sheets(side As SideID) As List(Of SheetSide)
            Return _pairs.Project.Files(side).SheetList
        End Function

        Private Shared Function Key(s As SheetSide, prop As MatchProperty) As String
            Select Case prop
                Case MatchProperty.Index : Return s.Index.ToString
                ' A sheet without a code name matches none.
                Case MatchProperty.CodeName : Return If(String.IsNullOrEmpty(s.CodeName), ChrW(0) & s.Side & s.Index, s.CodeName.ToUpperInvariant)
                Case Else : Return s.Name.ToUpperInvariant
            End Select
        End Function

        ''' <summary>
        ''' The sheet pairs with equal name, index or code name, in source order, leaving out the
        ''' sheets MatchInclude excludes. With scope First only the first pair; None gives none.
        ''' </summary>
        Friend Function Matched(scope As MatchScope, prop As MatchProperty) As IEnumerable(Of SheetMatch)
            If scope = MatchScope.None Then Return Enumerable.Empty(Of SheetMatch)()
            Dim tgt = Sheets(SideID.tgt).Where(Function(s) Not s.IsExcluded).ToList
            Dim res = From s In Sheets(SideID.src) Where Not s.IsExcluded
                      Let t = tgt.FirstOrDefault(Function(x) Key(x, prop) = Key(s, prop))
                      Where t IsNot Nothing
                      Select New SheetMatch(s.Name, t.Name)
            Return If(scope = MatchScope.First, res.Take(1), res)
        End Function

        ''' <summary>The sheets of side that have no match on the other side by MatchProperty.</summary>
        Friend Function Unmatched(side As SideID) As IEnumerable(Of SheetSide)
            Dim oppo = Sheets(1 - side).Select(Function(s) Key(s, _pairs.MatchProperty)).ToList
            Return Sheets(side).Where(Function(s) Not oppo.Contains(Key(s, _pairs.MatchProperty)))
        End Function
    End Class
#End Region

    Private _interop As Interop.Pairs
    Friend Function ToInterop() As Interop.Pairs
        If _interop Is Nothing Then _interop = New Interop.Pairs(Me)
        Return _interop
    End Function

End Class
