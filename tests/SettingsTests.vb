Imports Dorveren

Public Class SettingsTests

    ''' <summary>
    ''' Every group is set to a value other than its zero, so Clear and CloneFrom can be checked
    ''' field by field; the two pairs in FilterEquivalents give two Equivalents.
    ''' </summary>
    Private Shared Function Filled() As Settings
        Return New Settings With {
            .Contents = ContentFlag.Comments Or ContentFlag.Names,
            .Formats = FormatFlag.Enabled Or FormatFlag.Font,
            .Filters = FilterFlag.Enabled Or FilterFlag.RelativeTolerance,
            .FilterTolerance = 0.05,
            .FilterPattern = "$",
            .FilterEquivalents = "yes,Y;no,N",
            .Highlight = HighlightType.WithReset,
            .Report = ReportType.Hyperlinks,
            .Outline = OutlineFlag.Enabled Or OutlineFlag.MissingRows}
    End Function

    <Fact>
    Public Sub ClearGivesTheZeroedSettingsOfANewProject()
        Dim s = Filled()
        s.Clear()
        Assert.Equal(ContentFlag.None, s.Contents)
        Assert.Equal(FormatFlag.None, s.Formats)
        Assert.Equal(FilterFlag.None, s.Filters)
        Assert.Equal(0.0, s.FilterTolerance)
        Assert.Equal("", s.FilterPattern)
        Assert.Equal("", s.FilterEquivalents)
        ' The parsed Equivalents list must empty along with the FilterEquivalents string it comes
        ' from.
        Assert.Empty(s.Equivalents)
        Assert.Equal(HighlightType.None, s.Highlight)
        Assert.Equal(ReportType.None, s.Report)
        Assert.Equal(OutlineFlag.None, s.Outline)
        ' The three active checks follow from the zeroed flags.
        Assert.False(s.FilterIsActive OrElse s.FormatIsActive OrElse s.OutlineIsActive)
    End Sub

    <Fact>
    Public Sub CloneFromCopiesEveryValueIntoAnIndependentSnapshot()
        Dim s = Filled()
        Dim snap As New Settings
        snap.CloneFrom(s)
        ' Equal XML stands for equal values in every serialized field.
        Assert.Equal(s.ToXml, snap.ToXml)
        Assert.Equal(2, snap.Equivalents.Count)

        ' The ribbon compares the snapshot with the project's settings after the filter popup.
        s.FilterEquivalents = "a,b"
        ' The source changes after the copy, so the snapshot keeps its own values; the equivalents
        ' come back upper-cased and the filter stays on.
        s.Filters = FilterFlag.None
        Assert.Equal("YES,Y;NO,N", snap.FilterEquivalents)
        Assert.True(snap.FilterIsActive)
    End Sub

    <Theory>
    <InlineData(MatchScope.None, MatchProperty.Index, MatchType.Manual)>
    <InlineData(MatchScope.All, MatchProperty.Name, MatchType.AllByName)>
    <InlineData(MatchScope.All, MatchProperty.CodeName, MatchType.AllByCodeName)>
    <InlineData(MatchScope.First, MatchProperty.Index, MatchType.FirstByIndex)>
    Public Sub MatchTypeJoinsScopeAndProperty(scope As MatchScope, prop As MatchProperty, t As MatchType)
        ' The mapping goes both ways: for example, All with Name gives AllByName, and AllByName
        ' gives back All.
        Assert.Equal(t, Settings.GetMatchType(scope, prop))
        Assert.Equal(scope, Settings.GetMatchScope(t))
        ' Manual carries no property, so the property is checked only when a scope is set.
        If scope <> MatchScope.None Then Assert.Equal(prop, Settings.GetMatchProperty(t))
    End Sub

    <Fact>
    Public Sub XmlRoundTripsAndReadsTheStoredDefault()
        Dim s = Filled()
        Dim xml = s.ToXml
        Assert.StartsWith("<Settings>", xml)
        ' WithReset is stored as 2.
        Assert.Contains("<HighlightType>2</HighlightType>", xml)
        Assert.Equal(xml, Settings.FromXml(xml).ToXml)

        ' The factory default of My.Settings.ProjectSettings.
        s.Load("<Settings><HighlightType>1</HighlightType></Settings>")
        ' Loading a partial document replaces every value: the missing elements go back to their
        ' zeros even though Filled set them.
        Assert.Equal(HighlightType.Standard, s.Highlight)
        Assert.Equal(ContentFlag.None, s.Contents)
        Assert.Equal("", s.FilterEquivalents)

        ' Unreadable XML leaves the settings as they are.
        s.Load("<Settings><HighlightType>x")
        ' The failed load keeps the Standard value from the previous load.
        Assert.Equal(HighlightType.Standard, s.Highlight)
    End Sub

    <Fact>
    Public Sub TraceLevelFromTheRegistryFiltersTheTraceSource()
        Const k = "Software\Dorveren\Dorveren 11\11.0"
        ' Remembered so that cleanup deletes the key only if this test created it.
        Dim existed = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(k) IsNot Nothing
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(k)
            ' With targets 2 and level 3, the asserts expect Error to be traced and Information to
            ' be filtered out.
            key.SetValue("TraceTargets", "2")
            key.SetValue("TraceLevel", "3")
        End Using
        Try
            ' Start reads both values from this key.
            TrackAndTrace.Start()
            Assert.True(TrackAndTrace.Source.Switch.ShouldTrace(Diagnostics.TraceEventType.Error))
            Assert.False(TrackAndTrace.Source.Switch.ShouldTrace(Diagnostics.TraceEventType.Information))
        Finally
            ' Closed before the values are reset so the next Start builds the source again.
            TrackAndTrace.Close()
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(k, True)
                key.SetValue("TraceTargets", "0")
                ' Restarting with targets 0 returns tracing to no targets before the values are
                ' deleted.
                TrackAndTrace.Start() ' Targets back to None
                key.DeleteValue("TraceTargets") : key.DeleteValue("TraceLevel")
            End Using
            ' A key left behind would turn tracing on for later starts (TraceTargets defaults to 2).
            If Not existed Then Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(k)
        End Try
    End Sub

End Class
