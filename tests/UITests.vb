Imports Dorveren

Public Class UITests

    ' Here, as on any machine that only runs a compare, there is no WPF and no UI manager. The UI
    ' members a compare reaches must still work. WPF enums are given as their values, so this
    ' method also loads where PresentationFramework is missing.
    <Fact>
    Public Sub CompareReachesUIWithoutManager()
        Assert.False(UI.IsOpen)
        UI.ArrangeWindows()
        UI.HideOverlay(SideID.both)
        Assert.Equal(1.0, UI.DPIScale)
        If Type.GetType("Mono.Runtime") Is Nothing Then Return
        ' MessageBoxImage.Warning, MessageBoxButton.OKCancel, MessageBoxResult.Cancel: without WPF
        ' the default answer comes back.
        Assert.Equal(2, UI.Msg("text", UI.Owner.Excel, 48, 1, 2, "Dorveren 11"))
    End Sub

    <Fact>
    Public Sub FitToScreenShrinksThenMovesInside()
        Dim area As New Windows.Rect(0, 0, 1000, 800)
        Dim rc As New Windows.Rect(900, -50, 400, 900)
        UI.FitToScreen(area, rc)
        Assert.Equal(New Windows.Rect(600, 0, 400, 800), rc)
    End Sub

End Class
