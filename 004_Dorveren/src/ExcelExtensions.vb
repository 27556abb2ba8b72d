' Extension methods over the Excel interop objects let the rest of the program query and drive a
' running Excel instance. They cover releasing and validating COM references, deciding whether the
' application can take commands, reading Office settings from the registry, opening workbooks,
' finding window handles, and walking worksheets and ranges. Opening a file runs through
' LoadWorkbook, which first closes a matching Protected View window, then reuses or duplicates an
' open workbook of the same name, and only then opens from disk. Several version answers are kept
' in Static locals, so the first Application passed in fixes them for the whole process.
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports System.IO
Imports System.Math
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading

Module ExcelExtensions

    ''' <summary>
    ''' Grid limits of current Excel sheets; GetRows, GetCols and GetArea clamp lengths against them
    ''' so a Resize cannot run past the last row or column.
    ''' </summary>
    Private Const MAXROW As Integer = 1048576
    Private Const MAXCOL As Integer = 16384

    ''' <summary>
    ''' Returns True when the reference is already Nothing or was a COM object that has now been
    ''' fully released and cleared through ByRef. A non-COM object is left alone and gives False.
    ''' </summary>
    <Extension()> Public Function COMRelease(ByRef obj As Object) As Boolean
        If obj Is Nothing Then
            COMRelease = True
        ElseIf Marshal.IsComObject(obj) Then
            Marshal.FinalReleaseComObject(obj)
            obj = Nothing
            COMRelease = True
        Else
            COMRelease = False
        End If
    End Function

    ''' <summary>
    ''' The existing code list aside, CInt of a Boolean gives -1 for True and 0 for False. So a COM
    ''' object whose Application reads Nothing yields -1, one with a live Application yields 0, and
    ''' only a throwing property read reaches 1.
    ''' </summary>
    Private Function ObjIsNada(ByVal obj As Object) As Integer
        ' Return Codes:
        ' -1  Object is Nothing (Nada)
        '  0  Object is NOT a COM Object
        '  1  Object is a COM Object but doesn't have an Application Property
        ' -x  Object is a COM Object but Application Property has been released.

        Dim ok As Boolean = True
        If ok = (obj Is Nothing) Then
            ObjIsNada = -1
        ElseIf ok = Marshal.IsComObject(obj) Then
            Try
                ObjIsNada = CInt(CallByName(obj, "Application", CallType.Get) Is Nothing)
            Catch ex As Exception
                ObjIsNada = 1
            End Try
        Else
            ObjIsNada = 0
        End If
    End Function

    ''' <summary>
    ''' With the codes from ObjIsNada, Case Else is reached only when reading Application threw. The
    ''' proxy is then released and the caller's variable cleared through ByRef, so a later call sees
    ''' Nothing. A live object, code 0, gives False. The three overloads below for Window, Worksheet
    ''' and Range follow the same rule.
    ''' </summary>
    <Extension()> Public Function IsNada(ByRef wkb As Excel.Workbook) As Boolean
        Select Case ObjIsNada(wkb)
            Case -1 : IsNada = True
            Case 0 : IsNada = False
            Case Else
                Marshal.FinalReleaseComObject(wkb)
                wkb = Nothing
                IsNada = True
        End Select
    End Function

    <Extension()> Public Function IsNada(ByRef wnd As Excel.Window) As Boolean
        Select Case ObjIsNada(wnd)
            Case -1 : IsNada = True
            Case 0 : IsNada = False
            Case Else
                Marshal.FinalReleaseComObject(wnd)
                wnd = Nothing
                IsNada = True
        End Select
    End Function

    <Extension()> Public Function IsNada(ByRef wks As Excel.Worksheet) As Boolean
        Select Case ObjIsNada(wks)
            Case -1 : IsNada = True
            Case 0 : IsNada = False
            Case Else
                Marshal.FinalReleaseComObject(wks)
                wks = Nothing
                IsNada = True
        End Select
    End Function

    <Extension()> Public Function IsNada(ByRef rng As Excel.Range) As Boolean
        Select Case ObjIsNada(rng)
            Case -1 : IsNada = True
            Case 0 : IsNada = False
            Case Else
                Marshal.FinalReleaseComObject(rng)
                rng = Nothing
                IsNada = True
        End Select
    End Function

    <Extension()> Public Function IsReady(app As Excel.Application) As Boolean
        ' AndAlso stops at the first failure, so Ready and the command bar probe are never touched
        ' on a Nothing application.
        Return ((Not app Is Nothing) AndAlso app.Ready AndAlso BarReady(app))
    End Function

    ''' <summary>
    ''' Reports whether a command can be issued now. When Excel is not ready, an open message box
    ''' blocks it. Otherwise the class name of the focused window decides: the first group counts as
    ''' ready as it is, and the second group is sent Escape first and then counts as ready. Any
    ''' other focus gives False.
    ''' </summary>
    <Extension()> Public Function DoReady(app As Excel.Application) As Boolean
        If IsReady(app) Then Return True
        If Not UI.MessageBoxHandle = IntPtr.Zero Then Return False
        Select Case NativeMethods.GetFocusClassName
            ' Excel window classes
            Case "XLDESK", "XLMAIN", "EXCEL7", "FRM", "WND", "NUL"
                Return True
            Case "EXCEL<", "EXCEL=", "EXCEL6"
                NativeMethods.SendEsc()
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The default new-file command is enabled only when Excel accepts commands, so its state
    ''' stands in for readiness. Any COM failure is treated as not ready.
    ''' </summary>
    Private Function BarReady(app As Excel.Application) As Boolean
        Try
            Return app.CommandBars.GetEnabledMso("FileNewDefault")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same probe as BarReady, using the Visual Basic command; a failure reads as not ready.
    ''' </summary>
    <Extension()> Public Function VbaReady(app As Excel.Application) As Boolean
        Try
            Return app.CommandBars.GetEnabledMso("VisualBasic")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The early-bound Hwnd is tried first, and a late-bound read of the same property is the
    ''' fallback when that throws.
    ''' </summary>
    <Extension()> Public Function Handle(app As Excel.Application) As IntPtr
        Try
            Return New IntPtr(app.Hwnd)
        Catch ex As Exception
            Return New IntPtr(CInt(CallByName(app, "hWnd", CallType.Get)))
        End Try
    End Function

    ''' <summary>
    ''' Flipping the setting twice leaves it where it started. On Error Resume Next hides a failure
    ''' on either write.
    ''' </summary>
    <Extension()> Public Sub ScreenUpdate(app As Excel.Application)
        On Error Resume Next
        app.ScreenUpdating = Not app.ScreenUpdating : app.ScreenUpdating = Not app.ScreenUpdating
    End Sub

    ''' <summary>
    ''' Hides and reshows the formula bar while screen updating is off, then restores the caller's
    ''' screen updating value. Nothing happens when the bar is already hidden.
    ''' </summary>
    <Extension()> Public Sub FormulaBarUpdate(app As Excel.Application)
        On Error Resume Next
        If app.DisplayFormulaBar Then
            Dim scrupd As Boolean = app.ScreenUpdating
            app.ScreenUpdating = False
            app.DisplayFormulaBar = False
            app.DisplayFormulaBar = True
            app.ScreenUpdating = scrupd
        End If
    End Sub

    ''' <summary>
    ''' A Static local is initialised once, on the first call with a non-null app. Afterwards every
    ''' call returns that answer whatever app is passed. A Nothing app returns True without setting
    ''' the cache.
    ''' </summary>
    <Extension()> Public Function IsSDI(app As Excel.Application) As Boolean
        If app Is Nothing Then Return True
        ' determines if Office 2013 or higher app instance is SDI

        Static rslt As Boolean = (Val(app.Version) >= 15)
        Return rslt
    End Function

    ''' <summary>
    ''' Mirror of IsSDI with its own Static cache: versions below 15 are MDI, and a Nothing app
    ''' gives False without caching.
    ''' </summary>
    <Extension()> Public Function IsMDI(app As Excel.Application) As Boolean
        If app Is Nothing Then Return False
        ' determines if Office 2010 or lower app instance is MDI Excel.Application Instance

        Static rslt As Boolean = (Val(app.Version) < 15)
        Return rslt
    End Function

    ''' <summary>
    ''' Val reads the leading number of the version string, so "16.0" gives 16.0. The value is
    ''' cached on the first non-null call, and a Nothing app reports 15.0 without touching the
    ''' cache.
    ''' </summary>
    <Extension()> Public Function VersionNumber(app As Excel.Application) As Double
        If app Is Nothing Then Return 15.0

        Static dblVerNum As Double = Val(app.Version)
        Return dblVerNum
    End Function

    ''' <summary>
    ''' Runs the registry scan once per process: testcomplete is set before the scan, so even a
    ''' failed or skipped scan is never retried. Below version 15 the answer stays False. Otherwise
    ''' the product subkeys are searched for a ProductName matching the formatted component name.
    ''' With version 16 that name reads "Office 16 Click-To-Run Extensibility Component".
    ''' </summary>
    <Extension()> Public Function IsClickToRun(app As Excel.Application) As Boolean
        ' determines if 2013 app is ClickToRun or MSI

        Static testcomplete As Boolean = False
        Static rslt As Boolean

        If Not testcomplete Then
            testcomplete = True
            If VersionNumber(app) >= 15.0 Then
                Try
                    Const RegKeyCRClasses As String = "Installer\Products"
                    Dim regMsoName As String = String.Format("Office {0} Click-To-Run Extensibility Component", VersionNumber(app))
                    Using regKey As RegistryKey = My.Computer.Registry.ClassesRoot.OpenSubKey(RegKeyCRClasses)
                        If regKey IsNot Nothing Then
                            Dim subkeynames() As String = regKey.GetSubKeyNames
                            For Each subkey In subkeynames
                                Using subKey2 As RegistryKey = regKey.OpenSubKey(subkey)
                                    If subKey2 IsNot Nothing Then
                                        If regMsoName.Equals(subKey2.GetValue("ProductName")) Then
                                            rslt = True
                                            Exit For
                                        End If
                                    End If
                                End Using
                            Next
                        End If
                    End Using
                    ' The scan's answer is returned here on the first call; any exception during
                    ' the scan falls through to the False below.
                    Return rslt
                Catch
                End Try
            End If
            Return False
        End If
        Return rslt

    End Function

    ''' <summary>
    ''' Maps each canonical formula character to the character the current Excel locale uses. For
    ''' example, "," maps to the list separator, which is ";" under many European settings.
    ''' Parentheses map to themselves. The comparer ignores case, so looking up "r" finds the "R"
    ''' entry. The capacity of 11 equals the number of entries added.
    ''' </summary>
    <Extension()> _
    Public Function Separators(app As Excel.Application) As Dictionary(Of String, String)
        Const SIZE As Integer = 11
        Separators = New Dictionary(Of String, String)(SIZE, StringComparer.OrdinalIgnoreCase)

        With app
            Separators.Add(".", .International(Excel.XlApplicationInternational.xlDecimalSeparator))
            Separators.Add(",", .International(Excel.XlApplicationInternational.xlListSeparator))
            Separators.Add(";", .International(Excel.XlApplicationInternational.xlRowSeparator))
            Separators.Add("(", "(")
            Separators.Add(")", ")")
            Separators.Add("R", .International(Excel.XlApplicationInternational.xlUpperCaseRowLetter))
            Separators.Add("C", .International(Excel.XlApplicationInternational.xlUpperCaseColumnLetter))
            Separators.Add("[", .International(Excel.XlApplicationInternational.xlLeftBracket))
            Separators.Add("]", .International(Excel.XlApplicationInternational.xlRightBracket))
            Separators.Add("{", .International(Excel.XlApplicationInternational.xlLeftBrace))
            Separators.Add("}", .International(Excel.XlApplicationInternational.xlRightBrace))
        End With

    End Function

    <Extension()> Public Function ThemeNumber(app As Excel.Application) As Integer
        If app Is Nothing Then Return 0

        ' The value name depends on whether the global instance is MDI. A missing value returns
        ' the default 0; a missing key makes GetValue return Nothing, which CInt also turns into
        ' 0.
        Return CInt(Registry.GetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\{0}\Common", app.Version), If(IsMDI(My.Globals.xl), "Theme", "UI Theme"), 0))
    End Function

    <Extension()> Public Function ComingSoon(app As Excel.Application) As Boolean
        ' Only version 16 and later are read; older versions and a Nothing app give False.
        If app Is Nothing OrElse VersionNumber(app) < 16.0 Then Return False

        Return CBool(Registry.GetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\{0}\Common", app.Version), "EnableComingSoon", False))
    End Function

    <Extension()> Public Function PointerMode(app As Excel.Application) As Integer
        ' Only non-MDI instances are read; MDI versions and a Nothing app give 0.
        If app Is Nothing OrElse IsMDI(app) Then Return 0

        Return CInt(Registry.GetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\{0}\Common", app.Version), "OverridePointerMode", 0))
    End Function

    <Extension()> Public Function HardwareAccelerationDisabled(app As Excel.Application) As Boolean
        If app Is Nothing Then Return False

        ' The registry location differs by version: versions up to 14 keep the flag under Gfx,
        ' later ones under Common\Graphics with a different value name.
        If VersionNumber(app) <= 14.0 Then 'Office 2010 or lower
            Return CBool(Registry.GetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\{0}\Gfx", app.Version), "DisableHardware", 0))
        Else 'Office 2013 or higher
            Return CBool(Registry.GetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\{0}\Common\Graphics", app.Version), "DisableHardwareAcceleration", 0))
        End If
    End Function

    <Extension()> Public Function ClipboardIsCollecting(app As Excel.Application) As Boolean
        If app Is Nothing Then Return False

        ' A nonzero AcbOn value counts as collecting; when the value is missing, the default 0
        ' gives False.
        Return CBool(Registry.GetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\{0}\Common\General", app.Version), "AcbOn", 0))
    End Function

    ''' <summary>
    ''' Writes 0 only when the flag is currently set, and a failed write is ignored, so the call
    ''' never throws for registry reasons.
    ''' </summary>
    <Extension()> Public Sub ClipboardStopCollecting(app As Excel.Application)
        If ClipboardIsCollecting(app) Then
            Try
                Registry.SetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\{0}\Common\General", app.Version), "AcbOn", 0)
            Catch ex As Exception
            End Try
        End If
    End Sub

    <Extension()> Public Function GetOpenWorkbook(app As Excel.Application, fileName As String) As Excel.Workbook
        ' Matches on the file name without path, ignoring case. SingleOrDefault would throw on two
        ' matches, but Excel refuses to keep two open workbooks of the same name.
        Return app.Workbooks.Cast(Of Excel.Workbook).Where(Function(e) e.Name.Equals(fileName, StringComparison.OrdinalIgnoreCase)).SingleOrDefault
    End Function

    ''' <summary>
    ''' Late-bound so the collection is read by name. At version 12 or below the list stays empty.
    ''' </summary>
    <Extension()> Public Function ProtectedVwWindows(app As Excel.Application) As List(Of Object)
        ProtectedVwWindows = New List(Of Object)
        Dim ok As Boolean = (VersionNumber(app) > 12.0)
        If ok Then
            ProtectedVwWindows = CType(CallByName(app, "ProtectedViewWindows", CallType.Get), IEnumerable).Cast(Of Object).ToList
        End If
    End Function

    <Extension()> Public Function ProtectedVwWindow(app As Excel.Application, fileName As String) As Object
        If VersionNumber(app) > 12.0 AndAlso Not String.IsNullOrWhiteSpace(fileName) Then
            ' Each window's Name is read late-bound and compared to the file name ignoring case;
            ' the first match is returned, or Nothing.
            Return ProtectedVwWindows(app).Where(Function(e) DirectCast(CallByName(e, "Name", CallType.Get), String).Equals(fileName, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only acts with more than one monitor, and both the monitor test and the margin are cached on
    ''' the first call. At a DPI scale of 1.0 the margin is 25: a rectangle with Bottom 1060 on a
    ''' monitor whose work area ends at 1080 passes 1060 &gt; 1055 and becomes 1035. The result is
    ''' False unless an edge moved.
    ''' </summary>
    <Extension()> Public Function ShrinkFromEdge(ByRef rc As NativeMethods.RECT) As Boolean
        'shrinks a rectangle from the right and/or bottom if it's exact size would exceed the work area of the monitor it is closest to
        Static moreThanOneMonitor As Boolean = (System.Windows.Forms.Screen.AllScreens.Length > 1)
        Static shrinktweek As Integer = CInt(25.0 * UI.DPIScale)

        If moreThanOneMonitor AndAlso shrinktweek Then
            Dim rcM As NativeMethods.RECT = NativeMethods.GetNearestMonitorWorkArea(rc.Center)

            If rc.Bottom > rcM.Bottom - shrinktweek Then
                rc.Bottom -= shrinktweek
                ShrinkFromEdge = True 'bottom changed
            End If
            If rc.Right > rcM.Right - shrinktweek Then
                rc.Right -= shrinktweek
                ShrinkFromEdge = True 'right changed
            End If
        End If
    End Function

    ''' <summary>
    ''' Grows the rectangle outward by each margin: left and top move back, right and bottom move
    ''' forward. Zero margins are skipped.
    ''' </summary>
    <Extension()> Public Sub Extend(ByRef rc As NativeMethods.RECT, mg As NativeMethods.MARGINS)
        If mg.leftWidth Then rc.Left -= mg.leftWidth
        If mg.rightWidth Then rc.Right += mg.rightWidth
        If mg.topHeight Then rc.Top -= mg.topHeight
        If mg.bottomHeight Then rc.Bottom += mg.bottomHeight
    End Sub

    ''' <summary>
    ''' Two names are the same workbook when the full paths match ignoring case, or, with OneDrive
    ''' present, when both map to the same OneDrive key path. That second test lets a cloud URL
    ''' match its local synced path.
    ''' </summary>
    <Extension> Public Function WorkbookIsSameAs(wkb As Excel.Workbook, fullName As String) As Boolean
        Dim names() As String = {wkb.FullName, fullName}
        If names(0).Equals(names(1), StringComparison.OrdinalIgnoreCase) Then Return True

        If ExcelOneDrive.HasOneDrive() Then
            Dim keys() As String = {ExcelOneDrive.GetOneDriveKeyPath(names(0), False), ExcelOneDrive.GetOneDriveKeyPath(names(1), False)}
            If keys(0).Equals(keys(1), StringComparison.OrdinalIgnoreCase) Then Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Opens fullName or returns an already-open copy, and writes the final name back through
    ''' fullName. Errors go to errDescription, and the result is Nothing on failure. On Error Resume
    ''' Next covers the whole body, so any failing COM call falls through instead of throwing.
    ''' Events and alerts are saved here and restored near the end, and screen updating is restored
    ''' once the open-workbook check is done.
    ''' </summary>
    <Extension()> Public Function LoadWorkbook(app As Excel.Application, ByRef fullName As String, ByRef errDescription As String) As Excel.Workbook

        On Error Resume Next
        LoadWorkbook = Nothing
        Dim scrup As Boolean = app.ScreenUpdating
        Dim evnts As Boolean = app.EnableEvents
        Dim alerts As Boolean = app.DisplayAlerts
        Dim visible As Boolean = app.Visible

        app.EnableEvents = False
        app.ScreenUpdating = True

        Dim fileName As String = System.IO.Path.GetFileName(fullName)
        Dim protectedm As Boolean, preventduplicate As Boolean, returnexisting As Boolean, wndMoved As Boolean, moved As Boolean
        ' A file open in Protected View would block a normal open of the same file, so that window
        ' is closed first.
        If Not app.ProtectedVwWindow(fileName) Is Nothing Then
            ' Protected View Window
            protectedm = True
            CallByName(app.ProtectedVwWindow(fileName), "Close", CallType.Method)
        End If

        Dim alreadyopen As Excel.Workbook = app.GetOpenWorkbook(fileName)
        ' Select Case True takes the first branch whose test holds. No open workbook of that name
        ' does nothing. The same file is reused: its lowest-numbered window is shown and activated
        ' and the others are closed. A different file with the same name cannot be opened beside
        ' it, so preventduplicate routes the load through LoadDuplicate.
        Select Case True
            Case alreadyopen Is Nothing
            Case alreadyopen.WorkbookIsSameAs(fullName)
                With alreadyopen.Windows.Cast(Of Excel.Window).OrderBy(Function(e) e.WindowNumber).ToList
                    AutoSaveOff(alreadyopen)

                    With .First
                        .Visible = True
                        .Caption = False
                        .Activate()
                    End With
                    If .Count > 1 Then
                        .Skip(1).ToList.ForEach(Sub(e) e.Close())
                        My.Globals.xl.ScreenUpdate()
                    End If
                End With
                LoadWorkbook = alreadyopen
                fullName = alreadyopen.FullName
                ' check for duplicates in file names without paths; if file name matches we have an unresolved duplicate
            Case Else
                returnexisting = True
                preventduplicate = True
        End Select

        app.ScreenUpdating = scrup

        Dim ptrAppWnd As IntPtr, rc1 As NativeMethods.RECT
        ' Reached when nothing open could be reused; this path does the actual load.
        If LoadWorkbook Is Nothing Then
            moved = True

            ' In SDI with a visible, user-controlled Excel, the main window's normal rectangle is
            ' captured in rc1 and pulled in from the monitor edge if needed. The new workbook's
            ' window is later placed at rc1, so it appears where the current one was.
            If app.IsSDI And visible And My.Globals.xl.UserControl Then 'SDI windowing
                ptrAppWnd = app.Handle
                If NativeMethods.IsWindowVisible(ptrAppWnd) Then 'lets not mess with the app at this time!

                    rc1 = NativeMethods.GetWindowPlace(ptrAppWnd).normalPosition

                    If rc1.ShrinkFromEdge Then
                        NativeMethods.SetWindowPlace(ptrAppWnd, rc1, NativeMethods.SW.ShowNoActivate)
                        ' resize a window so that when reloaded it's size and position will remain constant
                        wndMoved = True
                    End If

                End If
            End If

            fullName = PathFunctions.PathSystemCase(fullName)
            app.DisplayAlerts = False

            ' Clears any error left by earlier resumed lines so the Err.Number test below reflects
            ' only the open.
            Err.Clear()

            ' An existing file whose name clashes with an open workbook is loaded as a copy
            ' instead of a second open.
            If preventduplicate AndAlso System.IO.File.Exists(fullName) Then
                LoadWorkbook = LoadDuplicate(app, fullName, errDescription)
            Else
                LoadWorkbook = app.Workbooks.Open(fullName, AddToMru:=True)
            End If

            ' A failed open leaves Err set, and its text becomes errDescription. When no error was
            ' raised but nothing loaded in the duplicate case, the duplicate message names both
            ' paths.
            If Err.Number Then
                errDescription = Err.Description
                TrackTraceHelper.TT("Ext.LoadWorkbook", "{0} '{1}' {2}{3}", "ERROR  :", fullName, vbNewLine, Err.Description)
            ElseIf LoadWorkbook Is Nothing Then
                If preventduplicate Then
                    errDescription = String.Format("{0}{1}{2}{3}{4}", My.Resources.Dialog_WorkbookDuplicate, vbNewLine, fullName, vbNewLine, alreadyopen?.FullName)
                    TrackTraceHelper.TT("Ext.LoadWorkbook", "{0} '{1}' {2}{3}", "ERROR  :", fullName, vbNewLine, Err.Description)
                End If
            End If

            If Not LoadWorkbook Is Nothing Then
                AutoSaveOff(LoadWorkbook)

                ' Marks the fresh workbook as saved, but only for Excel-type names and not for
                ' duplicates. A copy made by LoadDuplicate is a new unsaved workbook and keeps its
                ' dirty state.
                If Not preventduplicate AndAlso fileName.Contains(".xl", StringComparison.OrdinalIgnoreCase) Then
                    LoadWorkbook.Saved = True
                    ' this prevents re-prompting to save file
                End If

                If ExcelOneDrive.HasOneDrive() Then
                    ' For a workbook that resolved to an http address, the message loop is pumped
                    ' five times before continuing.
                    If LoadWorkbook.FullName.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                        ' this does not seem to be consistent. This allows some time for microsoft API server utility to process
                        For i As Integer = 0 To 4
                            System.Windows.Forms.Application.DoEvents()
                        Next i
                    End If
                End If

                If Not fullName.Equals(LoadWorkbook.FullName, StringComparison.OrdinalIgnoreCase) Then
                    fullName = LoadWorkbook.FullName
                End If

                ' rc1 stays an all-zero rectangle unless it was captured above, and the width and
                ' height tests skip the placement in that case.
                If app.Visible AndAlso app.IsSDI AndAlso LoadWorkbook.Windows(1).Visible AndAlso rc1.Right > rc1.Left AndAlso rc1.Bottom > rc1.Top Then
                    NativeMethods.SetWindowPlace(LoadWorkbook.Windows(1).WindowHandleApp, rc1, NativeMethods.SW.ShowNoActivate)
                End If
            End If
            app.ScreenUpdate()
        End If

        ' If several sheets are grouped in the active window, only the first stays selected.
        If Not app.ActiveWindow Is Nothing Then
            If app.ActiveWindow.SelectedSheets.Count > 1 Then
                CallByName(app.ActiveWindow.SelectedSheets(1), "Select", CallType.Method)
            End If
        End If

        app.DisplayAlerts = alerts
        app.EnableEvents = evnts

        ' Negating a VB Boolean gives 1 for True and 0 for False, so each flag is logged as 1 or
        ' 0; a successful load with a changed name logs both names.
        If LoadWorkbook Is Nothing Then
            TrackTraceHelper.TT("Ext.LoadWorkbook", "ERROR  : Load:{1} Dupl:{2} PrView:{3} WnMove:{4} Fullname :'{5}'{0}{6}", vbLf,
               CInt(-moved), CInt(-returnexisting), CInt(-protectedm), CInt(-wndMoved), fullName, errDescription)
        ElseIf LoadWorkbook.FullName.Equals(fullName, StringComparison.OrdinalIgnoreCase) Then
            TrackTraceHelper.TT("Ext.LoadWorkbook", "SUCCESS: Load:{1} Dupl:{2} PrView:{3} WnMove:{4} Fullname :'{5}'", vbLf,
               CInt(-moved), CInt(-returnexisting), CInt(-protectedm), CInt(-wndMoved), fullName)
        Else
            TrackTraceHelper.TT("Ext.LoadWorkbook", "SUCCESS: Load:{1} Dupl:{2} PrView:{3} WnMove:{4} {0}Fullname :'{5}'{0}FinalName:'{6}'", vbLf,
               CInt(-moved), CInt(-returnexisting), CInt(-protectedm), CInt(-wndMoved), fullName, LoadWorkbook.FullName)
        End If

        ' This block seems to be added everywhere there is possibility the workbooklist will change. Even though the system watches the workbooks collection
        If Not LoadWorkbook Is Nothing AndAlso UI.IsOpen Then
            Wpf.WorkbookListManager.Refresh()
        End If
        ' end of block that occurrs in multiple locations

    End Function

    ''' <summary>
    ''' Makes an unsaved copy of fullName while a same-named workbook is open. For C:\a\Book.xlsx,
    ''' path becomes C:\a\Book (Copy!) .xlsx, and the copy searched for is named Book (Copy!) 1.
    ''' </summary>
    Private Function LoadDuplicate(app As Excel.Application, fullName As String, ByRef errDescription As String) As Excel.Workbook

        Const copy As String = " (Copy!)"

        Dim fileName As String = System.IO.Path.GetFileName(fullName)
        Dim title As String = System.IO.Path.GetFileNameWithoutExtension(fullName)
        Dim filext As String = System.IO.Path.GetExtension(fullName)
        Dim path As String = fullName.Replace(filext, String.Format("{0} {1}", copy, filext))
        Dim fntmp As String = title & copy & " 1"

        Try

            LoadDuplicate = app.GetOpenWorkbook(fntmp)

            ' An open workbook with the copy name is reused only if its Template property equals
            ' fullName, which the lines below write on every copy they make. A property read
            ' failure is swallowed and treated as no match.
            If Not LoadDuplicate Is Nothing Then
                ' verify the template used to create it
                Dim prop As DocumentProperty = DirectCast(LoadDuplicate.BuiltinDocumentProperties, DocumentProperties)("Template")
                If fullName.Equals(prop.Value) Then
                    Return LoadDuplicate
                End If

                LoadDuplicate = Nothing
            End If

        Catch
        End Try

        If LoadDuplicate Is Nothing Then
            Dim visible As Boolean = app.Visible
            Dim scrupd As Boolean = app.ScreenUpdating
            Try
                app.ScreenUpdating = False
                If System.IO.File.Exists(fullName) Then
                    ' The source is renamed so the new workbook is based on a file whose name
                    ' differs from the open one. The Finally always moves it back, even when Add
                    ' fails. Nothing happens if the target name is already taken.
                    If Not System.IO.File.Exists(path) Then
                        System.IO.File.Move(fullName, path)
                        Try
                            LoadDuplicate = app.Workbooks.Add(path)
                        Catch ex As Exception
                        Finally
                            System.IO.File.Move(path, fullName)
                        End Try
                        If Not LoadDuplicate Is Nothing Then
                            Try
                                ' Records the source path so a later call can find and reuse this
                                ' copy through the Template check above.
                                DirectCast(LoadDuplicate.BuiltinDocumentProperties, DocumentProperties)("Template").Value = fullName
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If

            Catch ex As Exception
                errDescription = ex.Message
                TrackTraceHelper.TT("Ext.LoadDuplicate", "{0}'{1}'=>'{2}'{3}{4}", "Error:", fullName, path, vbNewLine, ex.ToString)
            Finally
                ' Visibility and screen updating are put back only when they differ from the saved
                ' values.
                If app.Visible <> visible Then app.Visible = visible
                If app.ScreenUpdating <> scrupd Then app.ScreenUpdating = scrupd
            End Try
        End If

    End Function

    Public Function WorkbookIsProtected(FullName As String) As Boolean

        Const OOXMLStrongEncryptionMask As Long = -2226271756974174256
        Dim data(7) As Byte

        If System.IO.File.Exists(FullName) Then
            ' ReadWrite sharing lets the header be read while Excel itself holds the file open.
            Using stream As New System.IO.FileStream(FullName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                If stream.Length >= 8 Then
                    stream.Read(data, 0, 8)
                End If
            End Using
        End If

        ' The first 8 bytes are read as a little-endian Int64 and compared to the constant. A
        ' missing file or one under 8 bytes leaves the buffer zero, which never equals the
        ' nonzero constant, so it reports False. The constant is the compound-file signature,
        ' which an encrypted OOXML workbook has; a legacy binary workbook (.xls, .xlt, .xla) has
        ' it unencrypted too, so its extension rules it out.
        Return (BitConverter.ToInt64(data, 0) = OOXMLStrongEncryptionMask) AndAlso
            Not {".xls", ".xlt", ".xla"}.Contains(System.IO.Path.GetExtension(FullName).ToLowerInvariant)
    End Function

    ''' <summary>
    ''' Creates an empty report workbook from a temporary template. A blank one-sheet workbook is
    ''' saved as an .xltx in the temp folder, closed, and a new workbook is added from that file.
    ''' The file is then deleted, so nothing stays on disk. For name Sales.csv the file is Sales
    ''' .xltx.
    ''' </summary>
    Public Function LoadWorkbookTemplate(app As Excel.Application,
                                          name As String) As Excel.Workbook

        LoadWorkbookTemplate = Nothing

        Dim tmpfile As String = Path.GetFileNameWithoutExtension(name).Trim & " .xltx"
        Dim fullName As String = Path.Combine(Path.GetTempPath, tmpfile)

        If app.WindowState <> Excel.XlWindowState.xlNormal Then app.WindowState = Excel.XlWindowState.xlNormal

        Dim visible As Boolean = app.Visible
        Dim scrupd As Boolean = app.ScreenUpdating

        If visible AndAlso scrupd Then app.ScreenUpdating = False

        Dim hW1 As IntPtr, rc1 As NativeMethods.RECT, errcond As Boolean, wndcount As Integer
        ' In SDI mode with the UI open, the main window's rectangle is saved in rc1. The window is
        ' shrunk from the monitor edge only when it reaches it, and hW1 is set only then, so the
        ' restore below runs only for a window that was moved.
        If UI.IsOpen Then 'whether to move window HWND1 out of the way manually to avoid Excel6-7 Window Resize Bug
            If visible AndAlso app.IsSDI Then 'SDI window management
                rc1 = NativeMethods.GetWindowPlace(app.Handle).normalPosition 'current normal size position
                wndcount = My.Globals.xl.Windows.Count
                Dim rc As NativeMethods.RECT = rc1
                errcond = rc.ShrinkFromEdge

                If errcond Then
                    hW1 = app.Handle
                    NativeMethods.SetWindowPlace(app.Handle, rc, NativeMethods.SW.ShowNoActivate)
                End If
            End If
        End If

        LoadWorkbookTemplate = app.Workbooks.Add(Template:=Excel.XlWBATemplate.xlWBATWorksheet)
        ' Any stale template from an earlier run is removed so SaveAs does not prompt or fail on
        ' an existing file.
        If System.IO.File.Exists(fullName) Then System.IO.File.Delete(fullName)
        LoadWorkbookTemplate.SaveAs(fullName, Excel.XlFileFormat.xlOpenXMLTemplate)
        LoadWorkbookTemplate.Close(False)

        LoadWorkbookTemplate = Nothing
        LoadWorkbookTemplate = app.Workbooks.Add(fullName)
        If System.IO.File.Exists(fullName) Then System.IO.File.Delete(fullName)

        If Not LoadWorkbookTemplate Is Nothing Then

            ' Tags the workbook with a fixed Template value so it can be told apart from user
            ' workbooks.
            DirectCast(LoadWorkbookTemplate.BuiltinDocumentProperties, DocumentProperties)("Template").Value = "Dorveren Report"

            ' In SDI with the UI open, the window goes to the tiler's report rectangle; otherwise
            ' it is set to normal state at width 600.
            With LoadWorkbookTemplate.Windows.Item(1)
                If UI.IsOpen AndAlso visible AndAlso app.IsSDI Then
                    NativeMethods.SetWindowPlace(.WindowHandleApp, CObj(UI.mgr).Tiler.rcRept, NativeMethods.SW.ShowNormal)
                Else
                    If .WindowState <> Excel.XlWindowState.xlNormal Then .WindowState = Excel.XlWindowState.xlNormal
                    .Width = 600
                End If
            End With

        End If

        ' Screen updating is only turned off when both visible and scrupd were True, so restoring
        ' scrupd covers that case; otherwise a toggle round trip through ScreenUpdate is used
        ' instead.
        If visible Then
            If hW1 <> IntPtr.Zero Then
                ' resets window position manually moved out of the way to avoid ExcelBugXL6-7
                NativeMethods.SetWindowPlace(hW1, rc1, NativeMethods.SW.ShowNoActivate)
            End If
            If scrupd Then
                app.ScreenUpdating = scrupd
            Else
                app.ScreenUpdate()
            End If
        End If

    End Function

    <Extension()> Public Function HasAccessVBOM(app As Excel.Application) As Boolean

        ' determines if forms --> programatic acess to VBObject Model is possible
        Dim regKeyVBOM As String = String.Format("Software\Microsoft\Office\{0}\Excel\Security", app.Version)
        ' The machine-wide setting is checked first and wins if it equals 1; otherwise the user
        ' setting decides. A missing value reads as the default 0, and a missing key reads as
        ' Nothing; both fail the comparison with 1.
        Dim HKLM As Object = Registry.GetValue(String.Format("HKEY_LOCAL_MACHINE\{0}", regKeyVBOM), "AccessVBOM", 0)
        If Object.Equals(HKLM, 1) Then
            Return True
        Else
            Dim HKCU As Object = Registry.GetValue(String.Format("HKEY_CURRENT_USER\{0}", regKeyVBOM), "AccessVBOM", 0)
            Return Object.Equals(HKCU, 1)
        End If

    End Function

    ''' <summary>
    ''' Both arrays need at least two elements, and pathOut must be allocated by the caller. When
    ''' the two input paths are equal ignoring case, only pathOut(0) is written and pathOut(1) keeps
    ''' its old value.
    ''' </summary>
    <Extension()> Public Sub GetAutoSavePaths(pathIn() As String, time As DateTime, ByRef pathOut() As String)
        Dim dir As String, nam As String
        For i As Integer = 0 To 1
            If i = 0 OrElse pathIn(0).ToLower <> pathIn(1).ToLower Then
                dir = Path.GetDirectoryName(pathIn(i))
                nam = Path.GetFileName(pathIn(i))
                ' Choose is 1-based, so i = 0 gives "src" and i = 1 gives "tgt". Book.xlsx
                ' becomes velreren, then yyMMdd_HHmmss, then src-Book.xlsx, in the same folder.
                pathOut(i) = Path.Combine(dir, String.Format("velreren{0:yyMMdd_HHmmss}{1}-{2}", time, Choose(i + 1, "src", "tgt"), nam))
            End If
        Next
    End Sub


    ''' <summary>
    ''' Uses the first window of the workbook; a Nothing workbook gives IntPtr.Zero.
    ''' </summary>
    <Extension()> Public Function WindowHandleApp(wkb As Excel.Workbook) As IntPtr
        If wkb Is Nothing Then
            Return IntPtr.Zero
        Else
            Return wkb.Windows(1).WindowHandleApp
        End If
    End Function

    ''' <summary>
    ''' In MDI every workbook window lives inside the one application window, so that window's
    ''' handle is returned. In SDI each workbook window has its own top-level handle, read
    ''' late-bound.
    ''' </summary>
    <Extension()> Public Function WindowHandleApp(wnd As Excel.Window) As IntPtr
        If wnd Is Nothing Then
            Return IntPtr.Zero
        ElseIf wnd.Application.IsMDI Then
            Return New IntPtr(wnd.Application.Hwnd)
        Else
            Return New IntPtr(CInt(CallByName(wnd, "hWnd", CallType.Get)))
        End If
    End Function

    <Extension()> Public Function WindowHandleDoc(app As Excel.Application, wnd As Excel.Window) As IntPtr
        Return WindowHandleDoc(wnd)
    End Function

    ''' <summary>
    ''' Finds the document child window. MDI: the EXCEL7 children under XLDESK are matched against
    ''' the window's caption. SDI: the one EXCEL7 under that window's own XLDESK is returned.
    ''' IntPtr.Zero means no match or a Nothing window.
    ''' </summary>
    <Extension()> Public Function WindowHandleDoc(wnd As Excel.Window) As IntPtr

        If wnd Is Nothing Then
            WindowHandleDoc = IntPtr.Zero
        ElseIf wnd.Application.IsMDI Then
            'with mdi office 2010 all workbooks are siblings that belong to the XL instance
            Dim hChildren = NativeMethods.GetChildWindows(NativeMethods.FindWindowEx(WindowHandleApp(wnd), IntPtr.Zero, "XLDESK", Nothing), "EXCEL7")
            Dim docName As String = CStr(wnd.Caption)
            For Each hChiled In hChildren
                Dim windowText As String = NativeMethods.GetWindowText(hChiled)
                ' Bracketed suffixes are stripped repeatedly from the end, so "Book1.xlsx
                ' [Read-Only] [Group]" becomes "Book1.xlsx" before it is compared with the
                ' caption.
                While windowText.EndsWith("]") AndAlso windowText.Contains("[")
                    windowText = windowText.Substring(0, windowText.LastIndexOf("[")).TrimEnd
                End While
                If windowText.Equals(docName) Then
                    Return hChiled
                End If
            Next
            Return IntPtr.Zero
        Else
            'with sdi office 2013 all workbooks only have one child window but have different top level parents
            Return NativeMethods.FindWindowEx(NativeMethods.FindWindowEx(WindowHandleApp(wnd), IntPtr.Zero, "XLDESK", Nothing), IntPtr.Zero, "EXCEL7", Nothing)

        End If

    End Function

    <Extension()> Public Function Workbook(wnd As Excel.Window) As Excel.Workbook
        ' IsNada may release and clear a dead proxy; a live window returns its parent cast to a
        ' workbook, or Nothing if the parent is not one.
        Return If(wnd.IsNada, Nothing, TryCast(wnd.Parent, Excel.Workbook))
    End Function

#Region "Worksheet Helpers"

    <Extension()> Public Function WorksheetList(wkb As Excel.Workbook,
                                                Optional ExcludeHidden As Boolean = True,
                                                Optional ExcludeEmpty As Boolean = True,
                                                Optional ExcludeProtected As Boolean = True) _
        As List(Of Excel.Worksheet)
        ' Each Exclude flag set to True removes that kind of sheet; set to False, its test always
        ' passes. Emptiness comes from IsEmpty below, which reads UsedRange on every sheet that
        ' reaches that test.
        WorksheetList = wkb.Worksheets.Cast(Of Excel.Worksheet) _
                               .Where(Function(wks) (wks.Visible = Excel.XlSheetVisibility.xlSheetVisible OrElse (Not ExcludeHidden)) AndAlso
                                                    (Not wks.ProtectContents OrElse (Not ExcludeProtected)) AndAlso
                                                    (Not IsEmpty(wks) OrElse (Not ExcludeEmpty))) _
                               .Select(Function(wks) wks).ToList
    End Function

    ''' <summary>
    ''' Name comparison here is the default binary one, so it is case-sensitive.
    ''' </summary>
    <Extension()> Public Function HasWorksheet(wkb As Excel.Workbook, name As String) As Boolean
        For Each e As Excel.Worksheet In wkb.Worksheets
            If e.Name = name Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Index is the sheet's position among all sheets, so the test is whether any worksheet sits at
    ''' that position.
    ''' </summary>
    <Extension()> Public Function HasWorksheet(wkb As Excel.Workbook, index As Integer) As Boolean
        For Each e As Excel.Worksheet In wkb.Worksheets
            If e.Index = index Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Visits every visible worksheet, scrolls its last pane to the top-left and selects that cell,
    ''' then reactivates the sheet that was active. Screen updating is off during the walk when it
    ''' was on. Errors are resumed, so one failing sheet does not stop the rest. The whole routine
    ''' runs only when the active sheet is a worksheet.
    ''' </summary>
    <Extension()> Public Sub ScrollHome(wkb As Excel.Workbook)
        If TypeOf wkb.ActiveSheet Is Excel.Worksheet Then
            Dim scrup As Boolean = wkb.Application.ScreenUpdating
            Dim active As Excel.Worksheet = wkb.ActiveSheet

            On Error Resume Next
            If scrup Then wkb.Application.ScreenUpdating = False
            For Each wks As Excel.Worksheet In wkb.Worksheets
                If wks.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                    wks.Activate()
                    With wks.Application.ActiveWindow
                        ' With split or frozen panes the last pane is the bottom-right one, which
                        ' is the pane that scrolls.
                        With .Panes(.Panes.Count)
                            .ScrollRow = 1
                            .ScrollColumn = 1
                            wks.Cells(.ScrollRow, .ScrollColumn).Activate()
                        End With
                    End With
                End If
            Next
            active.Activate()
            If scrup Then wkb.Application.ScreenUpdating = scrup
        End If
    End Sub

    ''' <summary>
    ''' Acts only on SDI instances. AutoSaveOn is read and written late-bound, and if the read
    ''' fails, autosave stays Nothing and CBool gives False, so nothing is written. Each change is
    ''' traced.
    ''' </summary>
    <Extension()> Public Sub AutoSaveOff(wkb As Excel.Workbook)
        If wkb Is Nothing Then Exit Sub
        If wkb.Application.IsSDI Then
            On Error Resume Next
            Dim autosave As Object = CallByName(wkb, "AutoSaveOn", CallType.Get)
            If CBool(autosave) Then
                TrackTraceHelper.TT("Ext.AutoSaveOff", String.Format("AutoSave disabled for {0}", wkb.Name))
                CallByName(wkb, "AutoSaveOn", CallType.Set, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A sheet with no content reports a single-cell UsedRange at A1 whose Value is Nothing; a
    ''' single filled cell keeps a value and so is not empty.
    ''' </summary>
    <Extension()> Public Function IsEmpty(wks As Excel.Worksheet) As Boolean
        Dim rng As Excel.Range = wks.UsedRange
        Return rng.Rows.Count = 1 AndAlso rng.Columns.Count = 1 AndAlso rng.Value Is Nothing
    End Function

    <Extension()> Public Function IsHidden(wks As Excel.Worksheet) As Boolean
        Return wks.Visible <> Excel.XlSheetVisibility.xlSheetVisible
    End Function

    <Extension()> Public Function IsProtected(wks As Excel.Worksheet) As Boolean
        ' Any one of the three protection flags counts as protected, unlike WorksheetList, which
        ' tests only ProtectContents.
        Return wks.ProtectContents OrElse wks.ProtectDrawingObjects OrElse wks.ProtectScenarios
    End Function

    <Extension()> Public Function UsedRangeWithData(wks As Excel.Worksheet) As Excel.Range
        Return ExcelFunctions.UsedRangeData(wks)
    End Function

    <Extension()> Public Function GetNamedRange(wks As Excel.Worksheet, str As String) As Excel.Range
        ' Errors are resumed, so a name whose RefersToRange throws is skipped instead of aborting
        ' the scan.
        On Error Resume Next
        For Each nme As Excel.Name In wks.Names
            If nme.NameLocal.Equals(str, StringComparison.OrdinalIgnoreCase) Then Return nme.RefersToRange
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the next free row below the used range. With UsedRange A1:C10 and data in row 10,
    ''' rng is A10:C10, CountA is above zero, so RowOffset becomes 1. Cells(2, 1) of that row is
    ''' A11, resized to Width columns. On an empty sheet CountA is 0 and the result starts at A1.
    ''' </summary>
    Friend Function DumpCell(wks As Excel.Worksheet, Optional Width As Integer = 1, Optional RowOffset As Integer = 0, Optional ColOffset As Integer = 0) As Excel.Range
        Dim rng As Excel.Range = LastRow(wks.UsedRange)
        If wks.Application.WorksheetFunction.CountA(rng.Cells) > 0 Then
            RowOffset += 1
        End If
        Return rng.Cells(RowOffset + 1, ColOffset + 1).Resize(1, Width)
    End Function

    ''' <summary>
    ''' Returns True once both reset steps have been tried, each with errors ignored; a Nothing
    ''' range gives False.
    ''' </summary>
    <Extension()> Public Function FindResetDialog(rng As Excel.Range) As Boolean

        If Not rng Is Nothing Then

            Try 'move up one cell to prevent change in next find and preserve last rowpos
                'dont change find format to preserve original behavior
                rng.Find(Nothing, Type.Missing, Excel.XlFindLookIn.xlValues, Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext, False, False, False)
            Catch ex As Exception
            End Try

            Try
                'moveup seems to dismiss dialogs after changefindformat
                If Not rng.Application.FindFormat Is Nothing Then rng.Application.FindFormat.Clear()
            Catch ex As Exception
            End Try
            Return True
        End If

    End Function

    <Extension()> Public Function AddressName(rng As Excel.Range) As String

        ' A visible defined name wins, then a table name when the range is the whole table
        ' ("Table1[#All]") or its data body ("Table1", which Excel reads as the data body alone),
        ' otherwise the local address. rng.Name throws when no name is defined, hence the Try.
        Dim nme As Excel.Name = Nothing, tbl As Excel.ListObject = Nothing
        Try
            nme = If(Not rng.Name Is Nothing, TryCast(rng.Name, Excel.Name), Nothing)
        Catch ex As Exception
        End Try
        Try
            tbl = rng.ListObject
        Catch ex As Exception
        End Try

        If Not nme Is Nothing AndAlso nme.Visible Then
            Return nme.NameLocal

        ElseIf Not tbl Is Nothing Then
            If rng.Address = tbl.Range.Address Then
                Return tbl.Name & "[#All]"
            ElseIf rng.Address = tbl.DataBodyRange.Address Then
                Return tbl.Name
            End If

        End If

        Return rng.AddressLocal

    End Function

    <Extension()> Public Function GetValue(rng As Excel.Range, Optional CleanUp As Boolean = True) As Object(,)
        ' Thin wrappers over ReadExcelData that only pick the property read. The formula readers
        ' always pass False for the clean-up flag.
        Return ExcelFunctions.ReadExcelData(rng, DataProperty.Value, CleanUp)
    End Function

    <Extension()> Public Function GetValue2(rng As Excel.Range, Optional CleanUp As Boolean = True) As Object(,)
        Return ExcelFunctions.ReadExcelData(rng, DataProperty.Value2, CleanUp)
    End Function

    <Extension()> Public Function GetFormulaA1(rng As Excel.Range, Optional Local As Boolean = True) As Object(,)
        If Local Then
            Return ExcelFunctions.ReadExcelData(rng, DataProperty.FormulaA1Local, False)
        Else
            Return ExcelFunctions.ReadExcelData(rng, DataProperty.FormulaA1, False)
        End If
    End Function

    <Extension()> Public Function GetFormulaRC(rng As Excel.Range, Optional Local As Boolean = True) As Object(,)
        If Local Then
            Return ExcelFunctions.ReadExcelData(rng, DataProperty.FormulaRCLocal, False)
        Else
            Return ExcelFunctions.ReadExcelData(rng, DataProperty.FormulaRC, False)
        End If
    End Function

    ''' <summary>
    ''' Top half rounds up: 5 rows give rows 1 to 3, 4 rows give rows 1 to 2.
    ''' </summary>
    <Extension()> Public Function HalfTop([rng] As Excel.Range) As Excel.Range
        With rng
            Dim row As Integer = .Rows.Count
            Return rng.Resize(CInt(Ceiling(row / 2)))
        End With
    End Function

    ''' <summary>
    ''' Complements HalfTop: 5 rows give Rows(4).Resize(2), rows 4 to 5; 4 rows give
    ''' Rows(3).Resize(2), rows 3 to 4. A single row returns the whole range, so both halves are
    ''' that row.
    ''' </summary>
    <Extension()> Public Function HalfBottom([rng] As Excel.Range) As Excel.Range
        With rng
            Dim row As Integer = .Rows.Count
            If row = 1 Then Return rng
            Return rng.Rows((row + 3) \ 2).Resize(row \ 2)
        End With
    End Function

    ''' <summary>
    ''' Same rounding as HalfTop applied to columns: 5 columns give columns 1 to 3.
    ''' </summary>
    <Extension()> Public Function HalfLeft([rng] As Excel.Range) As Excel.Range
        With rng
            Dim col As Integer = .Columns.Count
            Return rng.Resize(, CInt(Ceiling(col / 2)))
        End With
    End Function

    ''' <summary>
    ''' Same split as HalfBottom on columns: 5 columns give columns 4 to 5, and a single column is
    ''' returned whole.
    ''' </summary>
    <Extension()> Public Function HalfRight([rng] As Excel.Range) As Excel.Range
        With rng
            Dim col As Integer = .Columns.Count
            If col = 1 Then Return rng
            Return rng.Columns((col + 3) \ 2).Resize(, col \ 2)
        End With
    End Function

    <Extension()> Public Function GetRows(rng As Excel.Range, pos As Integer, Optional len As Integer = 1) As Excel.Range
        If rng Is Nothing OrElse len <= 0 Then Return Nothing
        ' Clamps the length so the last row stays within MAXROW. For pos 1048570 and len 10, the
        ' sum exceeds the limit and len becomes 7, ending exactly at 1048576. A clamp never goes
        ' below 1, and a nonpositive requested length returns Nothing.
        If pos + len > MAXROW Then len = Max(1, MAXROW - pos + 1)
        Return rng.Rows(pos).Resize(len)
    End Function

    <Extension()> Public Function GetCols(rng As Excel.Range, pos As Integer, Optional len As Integer = 1) As Excel.Range
        If rng Is Nothing OrElse len <= 0 Then Return Nothing
        ' Same clamp as GetRows against MAXCOL: pos 16380 with len 10 gives len 5.
        If pos + len > MAXCOL Then len = Max(1, MAXCOL - pos + 1)
        Return rng.Columns(pos).Resize(, len)
    End Function

    <Extension()> Public Function GetArea(rng As Excel.Range, rowPos As Integer, colpos As Integer,
                                          Optional rowLen As Integer = 1, Optional colLen As Integer = 1) As Excel.Range
        ' Rows and columns are clamped independently, each by the same rule as GetRows and
        ' GetCols.
        If rng Is Nothing OrElse rowLen <= 0 OrElse colLen <= 0 Then Return Nothing
        If rowPos + rowLen > MAXROW Then rowLen = Max(1, MAXROW - rowPos + 1)
        If colpos + colLen > MAXCOL Then colLen = Max(1, MAXCOL - colpos + 1)
        Return rng.Cells(rowPos, colpos).Resize(rowLen, colLen)
    End Function

    <Extension()> Public Function FirstCell(rng As Excel.Range) As Excel.Range
        If rng Is Nothing Then Return Nothing
        Return rng.Resize(1, 1)
    End Function

    <Extension()> Public Function FirstRow(rng As Excel.Range) As Excel.Range
        If rng Is Nothing Then Return Nothing
        Return rng.Resize(1)
    End Function

    <Extension()> Public Function FirstColumn(rng As Excel.Range) As Excel.Range
        If rng Is Nothing Then Return Nothing
        Return rng.Resize(, 1)
    End Function

    <Extension()> Public Function LastCell(rng As Excel.Range) As Excel.Range
        If rng Is Nothing Then Return Nothing
        ' Cells with row and column counts gives the bottom-right cell; for a multi-area range the
        ' counts come from the first area.
        Return rng.Cells(rng.Rows.Count, rng.Columns.Count)
    End Function

    <Extension()> Public Function LastRow(rng As Excel.Range) As Excel.Range
        If rng Is Nothing Then Return Nothing
        Return rng.Rows(rng.Rows.Count)
    End Function

    <Extension()> Public Function LastColumn(rng As Excel.Range) As Excel.Range
        If rng Is Nothing Then Return Nothing
        Return rng.Columns(rng.Columns.Count)
    End Function


#End Region


    'theme methods work differently on different excel versions
    <Extension()> Public Function ThemeClr(o As Excel.Interior) As Integer
        ' A failing ThemeColor read, such as a cell with no theme colour, returns 0; the four
        ' overloads differ only in the object read.
        Try
            Return CInt(o.ThemeColor)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    <Extension()> Public Function ThemeClr(o As Excel.Font) As Integer
        Try
            Return CInt(o.ThemeColor)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    <Extension()> Public Function ThemeClr(o As Excel.Borders) As Integer
        Try
            Return CInt(o.ThemeColor)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    <Extension()> Public Function ThemeClr(o As Excel.Border) As Integer
        Try
            Return CInt(o.ThemeColor)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Lazy: windows are read from Excel only as the caller enumerates.
    ''' </summary>
    <Extension()> Public Iterator Function VisibleWindows(app As Excel.Application) As IEnumerable(Of Excel.Window)
        For Each wnd As Excel.Window In app.Windows
            If wnd.Visible Then Yield wnd
        Next
    End Function

    ''' <summary>
    ''' Each flag set to True drops that kind of window. Empty means saved and never written to
    ''' disk, since such a workbook's FullName equals its Name. Personal means a workbook whose name
    ''' starts with Personal.xl, ignoring case. wnd.Workbook is the extension above, so it goes
    ''' through IsNada first.
    ''' </summary>
    <Extension()> Public Iterator Function Filter(col As Excel.Windows, Optional ExclMinimized As Boolean = False,
                                                   Optional ExclHidden As Boolean = True,
                                                   Optional ExclEmpty As Boolean = True,
                                                   Optional ExclPersonal As Boolean = True) _
            As IEnumerable(Of Excel.Window)

        For Each wnd As Excel.Window In col.Cast(Of Excel.Window)
            If ExclMinimized AndAlso wnd.WindowState = Excel.XlWindowState.xlMinimized Then Continue For
            If ExclHidden AndAlso Not wnd.Visible Then Continue For
            If ExclEmpty AndAlso wnd.Workbook.Saved AndAlso (wnd.Workbook.FullName = wnd.Workbook.Name) Then Continue For
            If ExclPersonal AndAlso wnd.Workbook.Name.StartsWith("Personal.xl", StringComparison.OrdinalIgnoreCase) Then Continue For
            Yield wnd
        Next

    End Function

End Module
