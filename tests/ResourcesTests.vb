Imports System.Resources
Imports Dorveren

Public Class ResourcesTests

    ' The manifest name that My.Resources.ResourceManager reads.
    Private Shared ReadOnly Res As New ResourceManager("Dorveren.Resources", GetType(XLVBError).Assembly)

    <Fact>
    Public Sub ComposedErrorNameFindsExcelErrorText()
        ' ExcelFunctions.ExcelErrorName composes the key as TypeName(e) & "_" & e.ToString.
        Dim e As XLVBError = XLVBError.errDiv0
        Assert.Equal("#DIV/0!", Res.GetString(TypeName(e) & "_" & e.ToString))
        Assert.Null(Res.GetString("XLVBError_errNone"))
    End Sub

    <Fact>
    Public Sub ChangingTheUICultureTellsListenersOnce()
        Dim before = Wpf.Localization.CultureManager.UICulture
        Dim raised As Integer
        Dim handler As EventHandler = Sub(s, e) raised += 1
        AddHandler Wpf.Localization.CultureManager.UICultureChanged, handler
        Try
            Dim de = Globalization.CultureInfo.GetCultureInfo("de-DE")
            Wpf.Localization.CultureManager.UICulture = de
            Wpf.Localization.CultureManager.UICulture = de
            Assert.Equal(1, raised)
            Assert.Equal(de, Threading.Thread.CurrentThread.CurrentUICulture)
        Finally
            RemoveHandler Wpf.Localization.CultureManager.UICultureChanged, handler
            Wpf.Localization.CultureManager.UICulture = before
        End Try
    End Sub

    <Fact>
    Public Sub RibbonImageLoadsAsImage()
        ' Application.GetNamedResourceObject("velreren11") hands this to the ribbon's LoadImage.
        Assert.IsAssignableFrom(Of System.Drawing.Image)(Res.GetObject("velreren11"))
    End Sub

End Class
