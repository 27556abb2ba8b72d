' Plays Excel's part for the Dorveren add-in, through the Excel and VSTO stand-ins: loads the add-in,
' asks for its ribbon and its automation object, and then drives that object as a VBA macro does
' (Application.COMAddIns("Dorveren.Addin").Object). Run: xvfb-run -a mono AddinHost.exe
Imports System.IO
Imports Microsoft.Office.Tools
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Dorveren
Imports Dorveren.Interop
Imports Excel = Microsoft.Office.Interop.Excel

Module Program

    ''' <summary>What Excel gives an add-in it loads: itself, as the host item "Application".</summary>
    Private Class Host
        Implements IServiceProvider, IHostItemProvider
        Private ReadOnly xl As Excel.Application
        Sub New(xl As Excel.Application)
            Me.xl = xl
        End Sub
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(IHostItemProvider), Me, Nothing)
        End Function
        Public Function GetHostObject(primaryType As Type, primaryCookie As String) As Object Implements IHostItemProvider.GetHostObject
            Return xl
        End Function
    End Class

    Sub Main()
        Dim xl As New Excel.Application
        Dim host As New Host(xl)
        Dim addin As New Dorveren.Addin.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory, host)
        AddHandler addin.Startup, Sub() Console.WriteLine("Add-in started.")

        ' Excel loads the add-in...
        Dim entry As IEntryPoint = addin
        entry.Initialize(host)
        entry.InitializeDataBindings()
        entry.FinishInitialization()

        ' ...asks for its ribbon and its automation object.
        Dim ext As IAddInExtension = addin
        Console.WriteLine("Ribbon XML:")
        Console.WriteLine(ext.CreateRibbonExtensibilityObject().GetCustomUI("Microsoft.Excel.Workbook"))
        Dim api = CType(ext.RequestComAddInAutomationService(), _IVelrerenApplication)
        Console.WriteLine("Automation object: " & TypeName(api))

        ' A macro: two workbooks to compare.
        Dim dir = Path.Combine(Path.GetTempPath(), "AddinHost")
        Directory.CreateDirectory(dir)
        Dim src = MakeBook(xl, Path.Combine(dir, "Book1.xlsx"), 1)
        Dim tgt = MakeBook(xl, Path.Combine(dir, "Book2.xlsx"), 2)

        Dim bt = api.NewBatch()
        AddHandler CType(bt, Batch).Feedback, Sub(type, text) Console.WriteLine($"Feedback {type}: {text}")
        bt.Src = src
        bt.Tgt = tgt
        Console.WriteLine("RunBatch: " & api.RunBatch(bt))

        Try
            Dim project = api.NewProject()
            project.Files.Load(src, tgt)
            project.Pairs.AddMatched()
            Console.WriteLine("Pairs: " & project.Pairs.Count)
            project.Execute()
            With project.Results
                Console.WriteLine($"Results: {.DifferentContents} contents, {.DifferentValues} values, {.DifferentFormats} formats")
            End With
            project.Close(True)
        Catch ex As Exception
            Console.WriteLine("NewProject: " & ex.Message)
        End Try

        ' Excel closes.
        entry.OnShutdown()
        xl.Quit()
        Console.WriteLine("Add-in shut down.")
    End Sub

    Private Function MakeBook(xl As Excel.Application, file As String, value As Integer) As String
        Dim wb = xl.Workbooks.Add()
        Dim ws As Excel.Worksheet = wb.Worksheets(1)
        ws.Range("A1").Value2 = "Item"
        ws.Range("B1").Value2 = value
        If IO.File.Exists(file) Then IO.File.Delete(file)
        wb.SaveAs(file)
        wb.Close(False)
        Return file
    End Function

End Module
