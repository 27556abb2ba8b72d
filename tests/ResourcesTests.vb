Imports Dorveren

Public Class ResourcesTests

    <Fact>
    Public Sub ExcelErrorNameFindsExcelErrorText()
        ' errDiv0 maps to the error text shown for a division by zero.
        Assert.Equal("#DIV/0!", ExcelFunctions.ExcelErrorName(XLVBError.errDiv0))
    End Sub

    <Fact>
    Public Sub ChangingTheUICultureTellsListenersOnce()
        Dim before = Wpf.Localization.CultureManager.UICulture
        Dim raised As Integer
        ' The handler counts how often the event fires.
        Dim handler As EventHandler = Sub(s, e) raised += 1
        AddHandler Wpf.Localization.CultureManager.UICultureChanged, handler
        Try
            Dim de = Globalization.CultureInfo.GetCultureInfo("de-DE")
            Wpf.Localization.CultureManager.UICulture = de
            ' Setting the same culture a second time raises no further event, so the count stays
            ' 1, and the thread's UI culture follows the new value.
            Wpf.Localization.CultureManager.UICulture = de
            Assert.Equal(1, raised)
            Assert.Equal(de, Threading.Thread.CurrentThread.CurrentUICulture)
        Finally
            RemoveHandler Wpf.Localization.CultureManager.UICultureChanged, handler
            ' Removing the handler and restoring the old culture in Finally keeps the shared
            ' culture state from carrying over into other tests.
            Wpf.Localization.CultureManager.UICulture = before
        End Try
    End Sub

    <Fact>
    Public Sub RibbonImageLoadsAsImage()
        ' The named resource comes back as an object assignable to a drawing Image.
        Assert.IsAssignableFrom(Of System.Drawing.Image)(Dorveren.Application.GetNamedResourceObject("velreren11"))
    End Sub

End Class
