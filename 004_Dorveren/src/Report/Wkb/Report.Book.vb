' Builds a formatted Excel report workbook from a comparison project. It loads a template, then
' writes a title and settings block, a table of compared pairs, an optional table of unmatched
' sheets, and one grouped section of result tables per pair. Last it applies outline and print
' settings to each sheet. The constructor fixes the order BookSetup, DataProject, DataPairList,
' DataSkipList, DataPairPump, PageSetup. The writers share the cursor range rng: each starts
' writing at its first row and moves it below what it wrote, so the order cannot change. In
' hyperlink mode, workbook names built here are joined by later formulas into links back to the
' compared files.
Imports System.Drawing.Printing
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Namespace Report.Wkb
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend Class Report

        ''' <summary>
        ''' The finished report workbook. It stays referenced after the constructor ends, while the
        ''' sheet and cursor ranges are set to Nothing.
        ''' </summary>
        Friend wkb As Excel.Workbook

#Region "Members.Private"
        ''' <summary>
        ''' Source of the pairs, file names, document properties and comparison settings written
        ''' into the report.
        ''' </summary>
        Private ReadOnly project As Project
        ''' <summary>
        ''' The single report sheet. It is kept very hidden while data is written and made visible
        ''' again at the end of the constructor.
        ''' </summary>
        Private ReadOnly wks As Excel.Worksheet
        ''' <summary>
        ''' Maps the fixed English style names used in code, such as "Heading 2", to the local style
        ''' names read from the macro workbook. Every .Style assignment goes through it, so the name
        ''' matches the running Excel's language.
        ''' </summary>
        Private ReadOnly dicStyleNames As New Dictionary(Of String, String)
        ''' <summary>
        ''' isHyper is True when the absolute value of the project's report setting equals
        ''' ReportType.Hyperlinks. isDiffed comes from the global settings and turns on per-cell
        ''' difference details.
        ''' </summary>
        Private ReadOnly isHyper, isDiffed As Boolean
        ''' <summary>
        ''' rng is the write cursor, initially the first six columns (A:F) of row 1. Inside each
        ''' writer, .Rows(n) counts from it, so .Rows(1) is the current row. rowSkipHeader holds the
        ''' unmatched-table heading row so PageSetup can collapse it.
        ''' </summary>
        Private rng, rowSkipHeader As Excel.Range
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Every step below carries a numeric line label, so an error message can name the failing
        ''' step through Err.Erl.
        ''' </summary>
        Public Sub New(prj As Project)

            ' Any error jumps to L1, which builds the message and then runs the same cleanup block
            ' as a normal finish.
            On Error GoTo L1
            Dim errMsg As String = Nothing
            ' Interactivity is saved so that cleanup only turns it back on when it was on at the
            ' start.
            Dim interactive As Boolean = Globals.xl.Interactive

100:        project = prj
101:        isHyper = Math.Abs(prj.Settings.Report) = ReportType.Hyperlinks
102:        isDiffed = Globals.sy.Settings.ReportHighlightDiffs

110:        Dim calc = Globals.xl.Calculation
111:        Dim cursor = Globals.xl.Cursor
112:        Globals.xl.Calculation = Excel.XlCalculation.xlCalculationManual
113:        Globals.xl.Cursor = Excel.XlMousePointer.xlWait
114:        Globals.xl.DisplayAlerts = False
115:        If interactive Then Globals.xl.Interactive = False

120:        wkb = ExcelExtensions.LoadWorkbookTemplate(Globals.xl, My.Resources.Report_WorkbookName)
121:        wkb.EnableAutoRecover = False
122:        wkb.KeepChangeHistory = False

130:        wks = CType(wkb.Worksheets(1), Excel.Worksheet)
131:        wks.Name = My.Resources.Report_WorksheetName
132:        rng = wks.Rows(1).Resize(, 6)

200:        BookSetup()

301:        Dim wksX = CType(wkb.Worksheets.Add, Excel.Worksheet)
302:        wksX.Name = "Patientia est virtus"
303:        wksX.Tab.Color = 217
310:        wks.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden

320:        Globals.xl.ScreenUpdating = True
321:        Application.DoEvents()
322:        Application.DoEvents()
323:        Application.DoEvents()
324:        Globals.xl.ScreenUpdating = False

330:        UI.DoEvents(False, ".ctor")

400:        DataProject()
410:        DataPairList()
420:        DataSkipList()
430:        DataPairPump()
440:        DataIgnoreErrors()

500:        wks.Visible = Excel.XlSheetVisibility.xlSheetVisible
501:        wks.Activate()
502:        wks.Range("a1").Select()
503:        wksX.Delete()

600:        For Each ws In wkb.Worksheets
601:            PageSetup(ws)
602:        Next

' Shared cleanup, reached after success and after an error. It clears the status bar, restores the
' application settings saved above and releases the working ranges.
L0:
801:        Globals.Status(Nothing, Nothing, -1, -1)

802:        Globals.xl.ScreenUpdating = True
803:        Globals.xl.DisplayAlerts = True
804:        Globals.xl.Cursor = cursor
805:        Globals.xl.Calculation = calc
806:        If interactive Then Globals.xl.Interactive = True
807:        rowSkipHeader = Nothing
808:        rng = Nothing
809:        wks = Nothing

810:        If Globals.xl.IsSDI Then
811:            prj.Window(SideID.tgt).Activate()
812:            prj.Window(SideID.src).Activate()
819:        End If

            ' The message box appears only when the error path set errMsg.
            If errMsg IsNot Nothing Then UI.Msg(errMsg, UI.Owner.Excel, System.Windows.MessageBoxImage.Error, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxResult.OK, "Dorveren 11")

            ' Leaves before L1 so a normal run does not fall into the error handler.
            Exit Sub
L1:
            ' Err.Erl returns the label of the last labelled line that ran. For example, a failure
            ' while writing result tables reports 430.
            errMsg = $"Error in ReportWriter.{vbLf}LineID:{Err.Erl}{vbLf}{Err.Description}"
            ' GoTo -1 clears the active error so that a new handler can be installed. Resume Next
            ' then lets the cleanup run through any further failures.
            On Error GoTo -1
            On Error Resume Next
            ' After an error, Excel's Interactive property is switched back on whatever its state
            ' was before.
            interactive = True
            GoTo L0
        End Sub
#End Region

#Region "Methods.Private"
        ''' <summary>
        ''' Prepares the workbook: localized style names, pruned and configured styles, default
        ''' table style, column widths and gridlines. The handler resumes at the next statement, so
        ''' one failed property does not stop the rest.
        ''' </summary>
        Public Sub BookSetup()
            On Error GoTo L0

            ' Adding a hyperlink makes the workbook hold the Hyperlink style. Clearing the range
            ' removes the link and its text and keeps the style for the lookups below.
            wks.Hyperlinks.Add(wks.Range("F2"), "", "F1", "-", "-").Range.Clear()
            ' The first sheet of the macro workbook holds named cells whose styles give the local
            ' style names.
            Dim wksXL = CType(Globals.xl.Workbooks(My.Macros.File).Worksheets(1), Excel.Worksheet)
            ' Range names use underscores because names cannot contain spaces. The two lists must
            ' keep the same length and order, because index i pairs a range name with its
            ' dictionary key.
            Dim ndx = Split("Normal;Hyperlink;Warning_Text;Heading_1;Heading_2;Heading_3", ";")
            Dim nms = Split("Normal;Hyperlink;Warning Text;Heading 1;Heading 2;Heading 3", ";")

            For i = 0 To UBound(ndx)
                Dim rng = wksXL.Range(ndx(i))
                dicStyleNames.Add(nms(i), rng.Style.NameLocal)
            Next

            ' Deletes each workbook style whose local name is not one of the six mapped styles,
            ' leaving only those the report applies.
            Dim nl = dicStyleNames.Values.ToList
            For Each st As Excel.Style In wkb.Styles
                If Not nl.Contains(st.NameLocal) Then st.Delete()
            Next

            wkb.BuiltinDocumentProperties("Author") = "dorveren"

            Dim tbl As Excel.TableStyle = Nothing
            ' If TableStyleLight2 is found, it becomes the workbook default, which the tables
            ' added later by AddEx pick up, since they pass no style.
            For Each tbl In wkb.TableStyles
                If tbl.Name = "TableStyleLight2" Then
                    Exit For
                End If
            Next

            If tbl Is Nothing Then
                tbl = CType(wkb.DefaultTableStyle, Excel.TableStyle)
            Else
                wkb.DefaultTableStyle = tbl
            End If

            Dim x = wkb.Styles(dicStyleNames("Hyperlink"))
            Dim s1 As Excel.Style = wkb.Styles(dicStyleNames("Heading 1"))
            Dim s2 As Excel.Style = wkb.Styles(dicStyleNames("Heading 2"))
            Dim s3 As Excel.Style = wkb.Styles(dicStyleNames("Heading 3"))

#Region "Heading 0"
            ' Body text is 9 pt, top-aligned and in the Light2 theme color. The Hyperlink style
            ' below uses the same size and color.
            With wkb.Styles(dicStyleNames("Normal"))
                .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
                .Font.Size = 9
                .Font.ThemeColor = Excel.XlThemeColor.xlThemeColorLight2
            End With
#End Region
#Region "Hyperlink"
            With x
                .IncludeFont = True
                .Font.Size = 9
                .Font.ThemeColor = Excel.XlThemeColor.xlThemeColorLight2
            End With
#End Region
#Region "Heading 1"
            ' The three heading styles share the same layout and fill and differ only in font size
            ' (15, 11, 9). The Include flags decide which groups of properties the style imposes
            ' on a cell.
            With s1
                .IncludeNumber = False
                .IncludeAlignment = True
                .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                .IncludeFont = True
                .Font.Size = 15
                .Font.ThemeFont = Excel.XlThemeFont.xlThemeFontMajor
                .Font.ThemeColor = Excel.XlThemeColor.xlThemeColorDark2
                .IncludeBorder = False
                .Borders.LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .IncludePatterns = True
                .Interior.ThemeColor = Excel.XlThemeColor.xlThemeColorLight2
                .IncludeProtection = False
            End With
#End Region
#Region "Heading 2"
            With s2
                .IncludeNumber = False
                .IncludeAlignment = True
                .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                .IncludeFont = True
                .Font.Size = 11
                .Font.ThemeFont = Excel.XlThemeFont.xlThemeFontMajor
                .Font.ThemeColor = Excel.XlThemeColor.xlThemeColorDark2
                .IncludeBorder = False
                .Borders.LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .IncludePatterns = True
                .Interior.ThemeColor = Excel.XlThemeColor.xlThemeColorLight2
                .IncludeProtection = False
            End With
#End Region
#Region "Heading 3"
            With s3
                .IncludeNumber = False
                .IncludeAlignment = True
                .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                .IncludeFont = True
                .Font.Size = 9
                .Font.ThemeFont = Excel.XlThemeFont.xlThemeFontMajor
                .Font.ThemeColor = Excel.XlThemeColor.xlThemeColorDark2
                .IncludeBorder = False
                .Borders.LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .IncludePatterns = True
                .Interior.ThemeColor = Excel.XlThemeColor.xlThemeColorLight2
                .IncludeProtection = False
            End With
#End Region
#Region "Cols/Rows"
            ' Column layout: A:B hold the link and count, C:D hold ranges or key and field, and
            ' E:F hold names and values with wrapping. Without database pairs, C:D are grouped so
            ' they can collapse, and E:F widen to 42; otherwise E:F are 31.5.
            With wks
                .StandardWidth = 10
                .Range("A:B").ColumnWidth = 10
                .Range("C:D").ColumnWidth = 10

                If Not project.Pairs.HasDBpairs Then
                    .Range("C:D").Group()
                    .Range("E:F").ColumnWidth = 42
                Else
                    .Range("E:F").ColumnWidth = 31.5
                End If

                .Range("E:F").WrapText = True
            End With
#End Region
#Region "Window"
            With wkb.Windows(1)
                .DisplayGridlines = False
            End With
#End Region

            Exit Sub
' Skips any failing step and continues with the next statement.
L0:
            Resume Next
        End Sub

        ''' <summary>
        ''' Writes the title block, an optional evaluation notice, the file section and the settings
        ''' section. It leaves rng one blank row below the last line written. On entry, rng is row
        ''' 1.
        ''' </summary>
        Public Sub DataProject()
            On Error Resume Next
            With rng
                .Style = dicStyleNames("Heading 1")
                .Range("A1").Value = My.Resources.Report_Title_Name
                .Range("F1").Value = My.Resources.Report_Title_Brand
                .Range("F1").Font.Size = wkb.Styles(dicStyleNames("Normal")).Font.Size
                .Range("F1").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                ' Text format keeps the date string as written instead of letting Excel convert it
                ' to a date.
                .Range("A2").NumberFormat = "@"
                .Range("A2").Value = Date.Now.ToString
                .Range("F2").NumberFormat = "@"
                .Range("F2").Value = My.Application.Info.Version.ToString
                .Range("F2").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight

                ' In hyperlink mode, A3 gets a note cell with a styled comment explaining the
                ' links.
                If isHyper Then
                    On Error Resume Next
                    Dim cell = .Range("A3")
                    cell.Value = My.Resources.Report_Hyperlink_Cell

                    ' The user name is swapped to a fixed author for the comment and then
                    ' restored.
                    Dim name$ = Globals.xl.UserName
                    Globals.xl.UserName = "dorveren"
                    Dim cmt = cell.AddComment(My.Resources.Report_Hyperlink_Comment)
                    Globals.xl.UserName = name

                    With cmt
                        With .Shape
                            .Placement = Excel.XlPlacement.xlMoveAndSize
                            .AutoShapeType = MsoAutoShapeType.msoShapeRectangle
                            .Shadow.Visible = MsoTriState.msoFalse
                            .Line.Weight = 0.25
                            With .TextFrame
                                .Characters.Font.ThemeFont = Excel.XlThemeFont.xlThemeFontMinor
                                .Characters.Font.Size = 9
                                .Characters.Font.Bold = False
                                ' Bolds the first line of the comment: characters 1 up to the one
                                ' before the first line feed. For example, a line feed at position
                                ' 6 bolds characters 1–5.
                                .Characters(1, InStr(.Characters.Text, vbLf) - 1).Font.Bold = True
                                .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                                .AutoSize = True
                            End With
                            With .Fill
                                ' ToWin32 yields the Win32 color integer that Excel's RGB property
                                ' expects.
                                .ForeColor.RGB = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.YellowGreen)
                            End With
                        End With
                    End With

                End If

                ' Moves to row 4, leaving row 3 for the hyperlink note and a gap.
                rng = CType(.Rows(4), Excel.Range)
            End With

            ' Evaluation editions get a centered warning row, and the cursor then moves two rows
            ' further down.
            If Globals.sy.License.Edition = Licensing.Editions.Evaluation Then
                With rng
                    .Style = dicStyleNames("Warning Text")
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenterAcrossSelection
                    .Font.Size = 14
                    .Range("A1").Value = My.Resources.Report_Info_Restriction
                    rng = CType(.Rows(3), Excel.Range)
                End With
            End If

            'MISC.
            With rng
                .Style = dicStyleNames("Heading 2")
                .Range("A1").Value = My.Resources.Report_Info_Files
                ' Shows only the file names: E for source and F for target, after mapping cloud
                ' paths to local ones.
                .Range("e1:f1").Value = {IO.Path.GetFileName(ExcelOneDrive.GetOneDriveLocalPath(project.Files(SideID.src).Name, True)),
                          IO.Path.GetFileName(ExcelOneDrive.GetOneDriveLocalPath(project.Files(SideID.tgt).Name, True))}
                .Range("e1:f1").ShrinkToFit = True

                ' Link_Src and Link_Tgt build the text "[" & folder & "\" & file & "]'«WKS»'!"
                ' from the path cell below (E2/F2) and the name cell (E1/F1). The sheet is shown
                ' and activated around Names.Add, then hidden again.
                If isHyper Then
                    wks.Visible = Excel.XlSheetVisibility.xlSheetVisible
                    wks.Activate()

                    wkb.Names.Add("Link_Src", $"=""[""&{ .Range("E2").Address(True, True)}&""\""&{ .Range("E1").Address(True, True)}&""]'«WKS»'!""")
                    wkb.Names.Add("Link_Tgt", $"=""[""&{ .Range("F2").Address(True, True)}&""\""&{ .Range("F1").Address(True, True)}&""]'«WKS»'!""")

                    wks.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden
                End If

                ' The cursor moves to the row below the file names, which is the same row the link
                ' names read their folder from.
                rng = CType(.Rows(2), Excel.Range)
            End With
            With rng
                ' Rows for folder, last save time and author, each with the source value in E and
                ' the target value in F.
                .Range("A1").Value = My.Resources.Report_Info_Paths
                .Range("e1:f1").WrapText = True
                .Range("e1:f1").Value = {IO.Path.GetDirectoryName(ExcelOneDrive.GetOneDriveLocalPath(project.Files(SideID.src).Name, True)),
                          IO.Path.GetDirectoryName(ExcelOneDrive.GetOneDriveLocalPath(project.Files(SideID.tgt).Name, True))}
                .Range("A2").Value = My.Resources.Report_Info_LastSaved
                .Range("e2:f2").Value = {project(SideID.src).BuiltinDocumentProperties("Last Save Time").Value.ToString,
                             project(SideID.tgt).BuiltinDocumentProperties("Last Save Time").Value.ToString}
                .Range("e2:f2").HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
                .Range("A3").Value = My.Resources.Report_Info_Author
                .Range("e3:f3").Value = {project(SideID.src).BuiltinDocumentProperties("Author").Value,
                             project(SideID.tgt).BuiltinDocumentProperties("Author").Value}

                ' Skips the blank row after the author row: folder, saved and author fill rows
                ' 1–3, row 4 stays empty and the cursor lands on 5.
                rng = CType(.Rows(5), Excel.Range)
            End With

            With rng
                .Style = dicStyleNames("Heading 2")
                .Range("A1").Value = My.Resources.Report_Settings_Title
                rng = CType(.Rows(2), Excel.Range)
            End With

            With rng
                .Range("A1").Value = My.Resources.Report_Settings_CompareContent
                .Range("A2").Value = My.Resources.Report_Settings_CompareFormats
                .Range("A3").Value = My.Resources.Report_Settings_Filter
                .Range("e1:f3").NumberFormat = "@"

                ' The Active bit is masked out of formats and filters before conversion, so the
                ' text lists only the chosen options. Inactive groups show "-".
                Dim content = Converters.ResourceEnumConverterBase.ConvertToString(project.Settings.Contents, True)
                Dim format = Converters.ResourceEnumConverterBase.ConvertToString(project.Settings.Formats And Not FormatFlag.Active, True)
                Dim filter = Converters.ResourceEnumConverterBase.ConvertToString(project.Settings.Filters And Not FilterFlag.Active, True)

                .Range("e1").Value = If(project.Settings.Contents > 0, content, "-")
                .Range("e2").Value = If(project.Settings.FormatIsActive, format, "-")
                .Range("e3").Value = If(project.Settings.FilterIsActive, filter, "-")

                ' Each E:F row gets its height fitted to the wrapped text and is then merged
                ' across.
                For Each x In .Range("e1:f3").Rows
                    With x
                        .WrapText = True
                        .EntireRow.AutoFit()
                        .EntireRow.RowHeight = .Width * .Height / .Width
                        .Merge(True)
                    End With
                Next

                If project.Settings.FilterIsActive Then

                    ' The relative-tolerance label and percent format apply only when the
                    ' tolerance is in (0, 1] and the RelativeTolerance flag is set. For example,
                    ' 0.05 with the flag is relative, while 2 with the flag uses the absolute
                    ' label.
                    If project.Settings.FilterTolerance > 0 AndAlso
       project.Settings.FilterTolerance <= 1 AndAlso
       project.Settings.Filters.HasFlag(FilterFlag.RelativeTolerance) Then

                        .Range("A4").Value = My.Resources.RibbonFilterToleranceLabelRel
                    Else

                        .Range("A4").Value = My.Resources.RibbonFilterToleranceLabelAbs
                    End If

                    .Range("A5").Value = My.Resources.Report_Settings_FilterEquivalents
                    .Range("e4:f5").NumberFormat = "@"
                    .Range("e4").Value = project.Settings.FilterTolerance
                    If project.Settings.FilterTolerance > 0 AndAlso
       project.Settings.FilterTolerance <= 1 AndAlso
       project.Settings.Filters.HasFlag(FilterFlag.RelativeTolerance) Then
                        .Range("e4").NumberFormat = "0.00%"
                        .Range("e4").HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
                    End If
                    .Range("e5").Value = project.Settings.FilterEquivalents

                    For Each x In .Range("e4:f5").Rows
                        With x
                            .WrapText = True
                            .EntireRow.AutoFit()
                            .EntireRow.RowHeight = .Width * .Height / .Width
                            .Merge(True)
                        End With
                    Next

                    ' Without a pattern, row 6 stays blank and the cursor goes to row 7. With a
                    ' pattern in row 6, row 7 stays blank and the cursor goes to row 8.
                    If String.IsNullOrEmpty(project.Settings.FilterPattern) Then
                        rng = CType(.Rows(7), Excel.Range)
                    Else
                        .Range("a6").Value = "Pattern"
                        With .Range("e6:f6")
                            .Merge(True)
                            .NumberFormat = "@"
                            .Value = project.Settings.FilterPattern
                        End With
                        rng = CType(.Rows(8), Excel.Range)
                    End If
                Else
                    ' With no active filter, only rows 1–3 are written, row 4 stays blank and the
                    ' cursor goes to row 5.
                    rng = CType(.Rows(5), Excel.Range)
                End If
            End With
        End Sub
        ''' <summary>
        ''' Writes the heading and the "Table_Pairs" table listing each compared pair. It names the
        ''' block "Home" and adds a ▼ link per row to that pair's section further down.
        ''' </summary>
        Private Sub DataPairList()
            On Error Resume Next
            With rng
                .Style = dicStyleNames("Heading 2")
                .Range("A1").Value = My.Resources.Report_Table_Compared

                ' pair has a header row plus one row per pair, with six columns.
                Dim pair As Object(,) = GetPairs(project, GetColumnHeaders(ResultType.NotSet))

                Dim left, right As Excel.Range
                ' Scratch cells two rows above the cursor, in columns C and D. They hold the link
                ' formulas while each per-pair name is derived, and are cleared afterwards.
                left = CType(.Cells(-1, 3), Excel.Range)
                right = CType(.Cells(-1, 4), Excel.Range)

                Dim li = GetRows(rng, 1, pair.GetLength(0) + 1)
                ' The "Home" name is the target of the ▲ link at the top of every pair section.
                li.Name = "Home"

                Dim rnLI = GetRows(rng, 2, pair.GetLength(0))
                rnLI.NumberFormat = "@"
                rnLI.Value = pair

                ' The header flag makes the array's first row the table header. The filter buttons
                ' are hidden.
                With rnLI.Worksheet.ListObjects.AddEx(Excel.XlListObjectSourceType.xlSrcRange, rnLI.Cells,,
                                                     Excel.XlYesNoGuess.xlYes)
                    .Name = "Table_Pairs"
                    .ShowAutoFilter = False
                End With
                ' Grouping the same rows more than once raises their outline level. PageSetup
                ' later shows levels 1–3 only.
                rnLI.EntireRow.Group()
                With GetRows(rnLI, 1, 1).EntireRow
                    .Group()
                    .Group()
                End With

                'ID-Links
                For i = 2 To rnLI.Rows.Count
                    ' Data rows start at 2 because row 1 is the header, so i = 2 links to
                    ' =Pair001. The PairNNN names are created later by DataPairPump and resolve
                    ' when clicked.
                    wks.Hyperlinks.Add(rnLI.Cells(i, 1), "", $"=Pair{i - 1:D3}", "goto:Details", "▼")

                    If isHyper Then
                        wks.Visible = Excel.XlSheetVisibility.xlSheetVisible
                        wks.Activate()

                        'links are not updateable in D-cells.
                        left.Formula = $"=SUBSTITUTE(Link_Src,""«WKS»"",IFERROR(LEFT({CType(rnLI.Cells(i, 5), Excel.Range).Address(True, True)},FIND(""!"",{CType(rnLI.Cells(i, 5), Excel.Range).Address(True, True)})-1),{CType(rnLI.Cells(i, 5), Excel.Range).Address(True, True)}))"
                        ' Each formula takes the sheet name from column E or F, cut before any
                        ' "!", and substitutes it for «WKS» in the matching Link_ name.
                        right.Formula = $"=SUBSTITUTE(Link_Tgt,""«WKS»"",IFERROR(LEFT({CType(rnLI.Cells(i, 6), Excel.Range).Address(True, True)},FIND(""!"",{CType(rnLI.Cells(i, 6), Excel.Range).Address(True, True)})-1),{CType(rnLI.Cells(i, 6), Excel.Range).Address(True, True)}))"

                        ' The 11th argument of Names.Add is RefersToR1C1Local, so each name takes
                        ' the scratch cell's formula in the local R1C1 form Excel returned. For
                        ' example, LinkNNNSrc backs the source address links of pair NNN.
                        wkb.Names.Add($"Link{i - 1:D3}Src",,,,,,,,,, left.FormulaR1C1Local)
                        wkb.Names.Add($"Link{i - 1:D3}Tgt",,,,,,,,,, right.FormulaR1C1Local)
                        wks.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden
                    End If
                Next

                ' Removes the scratch formulas once all names exist.
                If isHyper Then
                    left.Clear()
                    right.Clear()
                End If

                'formats
                GetRows(GetCols(rnLI, 1, 1), 2, rnLI.Rows.Count - 1).Style = dicStyleNames("Normal")
                ' Column A (links) is centered, and column B (result counts) is right-aligned with
                ' an indent.
                GetCols(rnLI, 1, 1).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                GetCols(rnLI, 2, 1).HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                GetCols(rnLI, 2, 1).IndentLevel = 1

                ' With 3 pairs, the array has 4 rows and the table fills rows 2–5. Row 6 stays
                ' blank and the cursor goes to row 7.
                rng = CType(.Rows(pair.GetLength(0) + 3), Excel.Range)
            End With
        End Sub
        ''' <summary>
        ''' Lists sheets left unmatched on either side. It only runs for automatic pairing over all
        ''' sheets.
        ''' </summary>
        Private Sub DataSkipList()
            On Error Resume Next

            If project.Pairs.MatchScope <> MatchScope.All OrElse project.Pairs.IsManual Then Exit Sub

            'Skipped files
            With rng
                Dim skip As Object(,) = GetSkips(project, GetColumnHeaders(ResultType.NotSet))

                ' A one-row array holds only the header, meaning nothing is unmatched, so no
                ' section is written.
                If skip.GetLength(0) = 1 Then Exit Sub

                ' Saved so PageSetup can collapse this section by default.
                rowSkipHeader = rng.EntireRow

                ' Groups the blank row above together with the heading, so the whole section folds
                ' away.
                .Offset(-1, 0).EntireRow.Group()
                .EntireRow.Group()
                .Style = dicStyleNames("Heading 2")
                .Range("A1").Value = My.Resources.Report_Table_Ignored

                Dim rnSK = GetRows(rng, 2, skip.GetLength(0))
                rnSK.NumberFormat = "@"
                rnSK.Value = skip

                With rnSK.Worksheet.ListObjects.AddEx(Excel.XlListObjectSourceType.xlSrcRange, rnSK.Cells,,
                                                     Excel.XlYesNoGuess.xlYes)
                    .Name = "Table_Unmatched"
                    .ShowAutoFilter = False
                End With
                rnSK.EntireRow.Group()
                rnSK.EntireRow.Group()
                GetRows(rnSK, 1, 1).EntireRow.Group()

                'formats
                GetRows(GetCols(rnSK, 1, 1), 2, rnSK.Rows.Count - 1).Style = dicStyleNames("Normal")
                GetCols(rnSK, 1, 1).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                GetCols(rnSK, 2, 1).HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                GetCols(rnSK, 2, 1).IndentLevel = 1

                ' Same cursor arithmetic as the pairs table: the header plus the rows below, one
                ' blank row, then the next section.
                rng = CType(.Rows(skip.GetLength(0) + 3), Excel.Range)
            End With
        End Sub
        ''' <summary>
        ''' Writes one section per pair. The section holds a named anchor with a ▲ link home, a
        ''' heading with the total count and both sheet names, optional linking or database option
        ''' rows, and then the result tables in a fixed order. A "no differences" row is written if
        ''' none exist, and a blank separator row follows.
        ''' </summary>
        Private Overloads Sub DataPairPump()
            For Each pair In project.Pairs
                Globals.Status(My.Resources.Status_Report, pair.Source.SheetName, -1, -1)

                With rng
                    ' PairNNN, for example Pair007 for IDX 7, is the anchor that the ▼ links in
                    ' the pairs table jump to.
                    wkb.Names.Add($"Pair{pair.IDX:D3}", .Range("A1"))
                    .Range("A1").Hyperlinks.Add(.Range("A1"), "", "=Home", "goto:Home", " ▲ ")
                    .Style = dicStyleNames("Heading 2")

                    With .Range("A1")
                        .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    End With

                    With .Range("B1")
                        ' Total of Count over every result the pair returns for ResultType.NotSet.
                        .Value = pair.Results(ResultType.NotSet).Sum(Function(s) s.Count)
                        .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                        .IndentLevel = 1
                    End With

                    .Range("E1").Value = pair.Source.Worksheet.Name
                    .Range("F1").Value = pair.Target.Worksheet.Name

                    ' row ends as the last heading row of the section: 2 with no options, 3 with
                    ' linking options, 4 with database options and key.
                    Dim row As Integer = 2

                    If pair.WSOptions <> WorksheetOptions.NotSet Then
                        With CType(.Rows(2), Excel.Range)
                            .Range("a1:b1").Merge()
                            .Range("e1:f1").Merge()
                            .Range("a1").Value = My.Resources.SelectPairLinkingTabHeader
                            .Range("e1").Value = Converters.ResourceEnumConverterBase.ConvertToString(pair.WSOptions, True)
                        End With
                        row += 1
                    ElseIf pair.IsDB AndAlso pair.DBOptions <> DatabaseOptions.NotSet Then
                        With CType(.Rows(2), Excel.Range)
                            .Range("a1:b1").Merge()
                            .Range("e1:f1").Merge()
                            .Range("a1").Value = My.Resources.SelectPairDatabaseTabHeader
                            .Range("e1").Value = Converters.ResourceEnumConverterBase.ConvertToString(pair.DBOptions, True)

                            .Range("a2:b2").Merge()
                            .Range("a2").Value = My.Resources.Report_TableDups_Title
                            .Range("e2").Value = pair.DBPrim.ToReportString()
                            .Range("e2:f2").Merge()
                        End With
                        row += 2
                    End If

                    ' The heading rows are grouped twice, matching the outline depth of the pairs
                    ' table.
                    With GetRows(rng, row, 1).EntireRow
                        .Group()
                        .Group()
                    End With

                    rng = CType(.Rows(row + 1), Excel.Range)
                End With

                ' Buckets the results by type. A type with no results gives an empty sequence, so
                ' WriteResults returns 0 and writes nothing for it.
                Dim dic = pair.Results(ResultType.NotSet).ToLookup(Function(e) e.Type)
                Dim c As Integer = 0

                ' Missing columns come first. Sheet pairs follow with missing rows. Database pairs
                ' follow with duplicate records, duplicate keys and then missing rows. Content,
                ' value, format, comment and name differences come last.
                c += WriteResults(pair, dic, ResultType.MissingCol)

                If Not pair.IsDB Then
                    c += WriteResults(pair, dic, ResultType.MissingRow)
                Else
                    c += WriteResults(pair, dic, ResultType.DuplicateRec)
                    c += WriteResults(pair, dic, ResultType.DuplicateKey)
                    c += WriteResults(pair, dic, ResultType.MissingRow)
                End If

                c += WriteResults(pair, dic, ResultType.DifferentContent)
                c += WriteResults(pair, dic, ResultType.DifferentValue)
                c += WriteResults(pair, dic, ResultType.DifferentFormat)
                c += WriteResults(pair, dic, ResultType.DifferentComment)
                c += WriteResults(pair, dic, ResultType.DifferentName)

                ' c sums the rows written by every table, so zero means no table appeared for this
                ' pair.
                If c = 0 Then
                    With rng
                        .Style = dicStyleNames("Heading 2")
                        .Range("A1").Value = My.Resources.Report_Table_NoDifferences
                        .EntireRow.Group()
                        rng = CType(.Rows(2), Excel.Range)
                    End With
                End If

                ' The current row becomes a grouped separator with wrapping in E:F, and the cursor
                ' moves past it.
                With rng
                    .EntireRow.Group()
                    GetCols(rng, 5, 2).WrapText = True
                    rng = CType(.Rows(2), Excel.Range)
                End With
            Next

        End Sub
        Private Sub DataIgnoreErrors()
        End Sub
        ''' <summary>
        ''' Writes one result table of the given type for pair p and returns its row count; with no
        ''' results it writes nothing. It writes a Heading 3 row with the title, a counter and an
        ''' optional extra header, then a table named from the pair index and a type suffix. It
        ''' leaves one blank row after the table.
        ''' </summary>
        Private Function WriteResults(p As Pair, lu As Lookup(Of ResultType, IResult), type As ResultType) As Integer
            Dim enu = lu(type)
            Dim cmts As IEnumerable(Of String) = Nothing
            Dim tag, hdr, hdrX, c0, c1 As String
            tag = String.Empty : hdr = String.Empty : hdrX = String.Empty : c0 = String.Empty : c1 = String.Empty
            ' The function name holds the return value. It is set before any writing, so an empty
            ' type returns 0 at once.
            WriteResults = enu.Count

            If WriteResults <= 0 Then Exit Function

            Dim ra As Object(,)

            ' For each type, the branch picks the title, the column headers, the counter shown in
            ' B and the table-name suffix. For example, pair 7 with value differences gets the
            ' table name Table007_1vals.
            Select Case type
                Case ResultType.MissingCol
                    tag = My.Resources.Report_TableCols_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.Cols
                    c1 = "0cols"
                Case ResultType.MissingRow
                    tag = My.Resources.Report_TableRows_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.Rows
                    c1 = "0rows"
                Case ResultType.DuplicateKey
                    tag = My.Resources.Report_TableDups_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.DupsKey
                    c1 = "0dups"
                Case ResultType.DuplicateRec
                    tag = My.Resources.Report_TableRecs_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.DupsRec
                    c1 = "0recs"
                Case ResultType.DifferentContent
                    ' Cell-level results are sorted by row and column. The detail strings are
                    ' built from the sorted sequence, so they stay in the same order as the table
                    ' rows.
                    enu = enu.OrderBy(Function(e) e.Refs.RowCol)
                    If isDiffed Then cmts = enu.Select(Function(r) DirectCast(r, ResultDiff).GetDetailsForReport())
                    tag = My.Resources.Report_TableFmls_Title
                    hdrX = My.Resources.Report_TableFmlsExtra_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.Contents
                    c1 = "1data"
                Case ResultType.DifferentValue
                    enu = enu.OrderBy(Function(e) e.Refs.RowCol)
                    If isDiffed Then cmts = enu.Select(Function(r) DirectCast(r, ResultDiff).GetDetailsForReport())
                    tag = My.Resources.Report_TableVals_Title
                    hdrX = My.Resources.Report_TableValsExtra_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.Values
                    c1 = "1vals"
                Case ResultType.DifferentFormat
                    enu = enu.OrderBy(Function(e) e.Refs.RowCol)
                    tag = My.Resources.Report_TableFmts_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.Formats
                    c1 = "2fmts"
                Case ResultType.DifferentComment
                    enu = enu.OrderBy(Function(e) e.Refs.RowCol)
                    tag = My.Resources.Report_TableCmts_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.Comments
                    c1 = "3cmts"
                Case ResultType.DifferentName
                    tag = My.Resources.Report_TableNames_Title
                    hdr = GetColumnHeaders(type)
                    c0 = p.Results.Counts.Names
                    c1 = "4name"
            End Select

            With rng
                .Style = dicStyleNames("Heading 3")
                .Range("A1:B1").NumberFormat = "@"
                .Range("B1").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                .Range("B1").IndentLevel = 1
                .Range("A1").Value = tag
                ' The counter is stored as text with a leading space, because A1:B1 were just
                ' formatted as text.
                .Range("B1").Value = " " & c0

                If Not String.IsNullOrEmpty(hdrX) Then
                    .Range("E1").NumberFormat = "@"
                    .Range("E1").Value = hdrX
                End If

                .EntireRow.Group()
                rng = CType(.Rows(2), Excel.Range)
            End With

            ' ra holds a header row plus one row per result in six columns, and the target range
            ' is resized to fit it exactly.
            ra = GetResults(p.IDX, enu, hdr, p.IsDB)
            With rng.Resize(ra.GetLength(0), ra.GetLength(1))
                .NumberFormat = "@"

                ' The first two columns hold addresses. In hyperlink mode they become General so
                ' the HYPERLINK formulas are evaluated rather than shown as text.
                Dim cols = GetCols(.Cells, 1, 2)
                If isHyper Then cols.NumberFormat = "General"
                cols.HorizontalAlignment = Excel.XlHAlign.xlHAlignRight

                ' Assigning the array to Formula writes plain strings as constants and strings
                ' starting with "=" as formulas.
                .Formula = ra

                If isDiffed AndAlso cmts IsNot Nothing Then
                    ' The macro receives the table's cells and one detail string per result, in
                    ' the sorted order.
                    My.Macros.Run(My.Macros.WriteDiffs, New Object() { .Cells, cmts.ToArray})
                End If

                With .Worksheet.ListObjects.AddEx(Excel.XlListObjectSourceType.xlSrcRange, .Cells,,
                                              Excel.XlYesNoGuess.xlYes)
                    .Name = $"Table{p.IDX:D3}_{c1}"
                    .ShowAutoFilter = False
                End With

                ' The table plus the row below it is grouped twice, and the header row is grouped
                ' once more, giving the outline levels that PageSetup collapses.
                .Resize(.Rows.Count + 1).EntireRow.Group()
                .Resize(.Rows.Count + 1).EntireRow.Group()
                .Resize(1).EntireRow.Group()

                ' rng still points at the table's header row here. For example, 4 results give 5
                ' table rows, row 6 stays blank and the cursor goes to row 7.
                rng = CType(rng.Rows(.Rows.Count + 2), Excel.Range)
            End With
        End Function

        ''' <summary>
        ''' Returns a (pairs + 1) × 6 array. Row 0 holds the headers. Each data row holds the result
        ''' total, the relative source and target addresses, and the two display names. Column 0 of
        ''' the data rows stays empty for the ▼ links.
        ''' </summary>
        Private Shared Function GetPairs(project As Project, headers$) As Object(,)
            Dim arr = New Object(project.Pairs.Count, 5) {}
            With project
                ' The header string must split into at least six parts, one per column.
                Dim col = Split(headers, ";", -1, vbBinaryCompare)
                Dim idx As Integer

                For cols = 0 To 5
                    arr(0, cols) = col(cols)
                Next

                For Each pair In project.Pairs
                    idx += 1
                    arr(idx, 1) = pair.Results(ResultType.NotSet).Sum(Function(s) s.Count)
                    arr(idx, 2) = pair.Source.Range.AddressLocal(0, 0)
                    arr(idx, 3) = pair.Target.Range.AddressLocal(0, 0)
                    arr(idx, 4) = pair.Source.DisplayName
                    arr(idx, 5) = pair.Target.DisplayName
                Next
            End With
            Return arr
        End Function
        ''' <summary>
        ''' Returns one row per unmatched sheet under a header row. Source sheets come first, in
        ''' column 4; target sheets follow, in column 5. For example, 2 source and 1 target sheets
        ''' fill E2:E3 and then F4.
        ''' </summary>
        Private Shared Function GetSkips(project As Project, headers$) As Object(,)
            Dim arr = New Object(project.Pairs.SourceUnmatched.Count + project.Pairs.TargetUnmatched.Count, 5) {}
            With project
                Dim col = Split(headers, ";", -1, vbBinaryCompare)
                Dim idx As Integer

                For cols = 0 To 5
                    arr(0, cols) = col(cols)
                Next

                For Each sk In .Pairs.SourceUnmatched
                    idx += 1
                    arr(idx, 4) = sk.Name
                Next
                For Each sk In .Pairs.TargetUnmatched
                    idx += 1
                    arr(idx, 5) = sk.Name
                Next
            End With
            Return arr
        End Function
        ''' <summary>
        ''' Turns results into a header row plus one row per result: source and target addresses in
        ''' columns 0–1, key and field in 2–3, and values in 4–5.
        ''' </summary>
        Private Function GetResults(index%, enu As IEnumerable(Of IResult), headers$, isDB As Boolean) As Object(,)
            Dim arr = New Object(enu.Count, 5) {}
            Dim col = Split(headers, ";", -1, vbBinaryCompare)

            ' Falls back to placeholder headers when the header string does not split into exactly
            ' six columns.
            If col.Length <> 6 Then col = {"a", "b", "c", "d", "e", "f"}

            For cols = 0 To 5
                arr(0, cols) = col(cols)
            Next

            Dim idx As Integer

            ' Sheet pairs leave the key and field columns empty.
            If Not isDB Then
                For Each r In enu
                    idx += 1
                    arr(idx, 0) = r.Source.Adr
                    arr(idx, 1) = r.Target.Adr

                    arr(idx, 4) = r.Source.Val
                    arr(idx, 5) = r.Target.Val

                    ' An address becomes =HYPERLINK(LinkNNNSrc&"<full address>","<short
                    ' address>"), so the link opens the cell in the compared file and shows the
                    ' short address.
                    If isHyper AndAlso arr(idx, 0) IsNot Nothing Then _
                        arr(idx, 0) = $"=HYPERLINK(Link{index:D3}Src&""{r.Source.AdrFull}"",""{arr(idx, 0)}"")"
                    If isHyper AndAlso arr(idx, 1) IsNot Nothing Then _
                        arr(idx, 1) = $"=HYPERLINK(Link{index:D3}Tgt&""{r.Target.AdrFull}"",""{arr(idx, 1)}"")"
                Next
            Else
                For Each r In enu
                    idx += 1
                    ' Database link rows also fill the key and field columns from the source side;
                    ' other database rows leave them empty.
                    If r.ID = SideID.lnk Then

                        arr(idx, 0) = r.Source.Adr
                        arr(idx, 1) = r.Target.Adr

                        arr(idx, 2) = r.Source.Key
                        arr(idx, 3) = r.Source.Fld
                        arr(idx, 4) = r.Source.Val
                        arr(idx, 5) = r.Target.Val
                    Else
                        arr(idx, 0) = r.Source.Adr
                        arr(idx, 1) = r.Target.Adr

                        arr(idx, 4) = r.Source.Val
                        arr(idx, 5) = r.Target.Val
                    End If

                    If isHyper AndAlso arr(idx, 0) IsNot Nothing Then _
                        arr(idx, 0) = $"=HYPERLINK(Link{index:D3}Src&""{r.Source.AdrFull}"",""{arr(idx, 0)}"")"
                    If isHyper AndAlso arr(idx, 1) IsNot Nothing Then _
                        arr(idx, 1) = $"=HYPERLINK(Link{index:D3}Tgt&""{r.Target.AdrFull}"",""{arr(idx, 1)}"")"
                Next
            End If
            Return arr
        End Function
        ''' <summary>
        ''' Returns six semicolon-separated header names for the given result type. A repeated name
        ''' gets a trailing space, because column headers within one Excel table must be unique.
        ''' </summary>
        Private Function GetColumnHeaders(t As ResultType) As Object
            ' Static keeps the format template across calls.
            Static x = "{0};{1};{2};{3};{4};{5}"
            Select Case t
                Case ResultType.MissingCol
                    Return String.Format(x, My.Resources.Report_TableHeaders_Range,
                         My.Resources.Report_TableHeaders_Range & " ",
                         My.Resources.Report_TableHeaders_Field,
                         My.Resources.Report_TableHeaders_Field & " ",
                         My.Resources.Report_TableHeaders_Result,
                         My.Resources.Report_TableHeaders_Result & " ")
                Case ResultType.MissingRow, ResultType.DuplicateRec, ResultType.DuplicateKey
                    Return String.Format(x, My.Resources.Report_TableHeaders_Range,
                         My.Resources.Report_TableHeaders_Range & " ",
                         My.Resources.Report_TableHeaders_Key,
                         My.Resources.Report_TableHeaders_Key & " ",
                         My.Resources.Report_TableHeaders_Result,
                         My.Resources.Report_TableHeaders_Result & " ")
                Case ResultType.DifferentContent
                    Return String.Format(x, My.Resources.Report_TableHeaders_Range,
                         My.Resources.Report_TableHeaders_Range & " ",
                         My.Resources.Report_TableHeaders_Key,
                         My.Resources.Report_TableHeaders_Field,
                         My.Resources.Report_TableHeaders_Formula,
                         My.Resources.Report_TableHeaders_Formula & " ")
                Case ResultType.DifferentValue
                    Return String.Format(x, My.Resources.Report_TableHeaders_Range,
                         My.Resources.Report_TableHeaders_Range & " ",
                         My.Resources.Report_TableHeaders_Key,
                         My.Resources.Report_TableHeaders_Field,
                         My.Resources.Report_TableHeaders_Value,
                         My.Resources.Report_TableHeaders_Value & " ")
                Case ResultType.DifferentFormat
                    Return String.Format(x, My.Resources.Report_TableHeaders_Range,
                         My.Resources.Report_TableHeaders_Range & " ",
                         My.Resources.Report_TableHeaders_Key,
                         My.Resources.Report_TableHeaders_Field,
                         My.Resources.Report_TableHeaders_Format,
                         My.Resources.Report_TableHeaders_Format & " ")
                Case ResultType.DifferentComment
                    Return String.Format(x, My.Resources.Report_TableHeaders_Range,
                         My.Resources.Report_TableHeaders_Range & " ",
                         My.Resources.Report_TableHeaders_Key,
                         My.Resources.Report_TableHeaders_Field,
                         My.Resources.Report_TableHeaders_Comment,
                         My.Resources.Report_TableHeaders_Comment & " ")
                Case ResultType.DifferentName
                    Return String.Format(x, My.Resources.Report_TableHeaders_Name,
                         My.Resources.Report_TableHeaders_Name & " ",
                         My.Resources.Report_TableHeaders_Key,
                         My.Resources.Report_TableHeaders_Field,
                         My.Resources.Report_TableHeaders_NameRef,
                         My.Resources.Report_TableHeaders_NameRef & " ")
                ' Headers for the pairs and unmatched tables: link, result count, two range
                ' columns and two sheet columns.
                Case ResultType.NotSet
                    Return String.Format(x, My.Resources.Report_TableHeaders_Link,
                         My.Resources.Report_TableHeaders_Result,
                         My.Resources.Report_TableHeaders_Range,
                         My.Resources.Report_TableHeaders_Range & " ",
                         My.Resources.Report_TableHeaders_Sheet,
                         My.Resources.Report_TableHeaders_Sheet & " ")
                Case Else
                    Return String.Format(x, "a", "b", "c", "d", "e", "f")
            End Select
        End Function
        ''' <summary>
        ''' Sets outline summaries above and to the left and shows only row levels 1–3, which
        ''' collapses the deeper groups. It also collapses the unmatched table, then applies the
        ''' print settings.
        ''' </summary>
        Private Sub PageSetup(ws As Excel.Worksheet)
            With ws.Outline
                .AutomaticStyles = False
                .SummaryRow = Excel.XlSummaryRow.xlSummaryAbove
                .SummaryColumn = Excel.XlSummaryColumn.xlSummaryOnLeft
                .ShowLevels(3, 1)
            End With
            If rowSkipHeader IsNot Nothing Then rowSkipHeader.ShowDetail = False

            ' If listing the installed printers throws, E2 gets the active printer's name in red
            ' (color index 3).
            Try
                Dim printers = PrinterSettings.InstalledPrinters
            Catch ex As Exception
                ws.Range("E2").Value = Globals.xl.ActivePrinter
                ws.Range("E2").Font.ColorIndex = 3
            End Try

            ' Excel version 12 takes the PAGE.SETUP macro path; every other version uses the
            ' object model.
            If ExcelExtensions.VersionNumber(Globals.xl) = 12 Then
                PagePrintSetupXL12(ws, False)
            Else
                PagePrintSetup(ws)
            End If
        End Sub
        Private Sub PagePrintSetup(ws As Excel.Worksheet)
            ' PrintCommunication is turned off so the page settings below are applied as one
            ' batch. Errors from setting it are ignored, and it is turned back on at the end.
            Try : Globals.xl.PrintCommunication = False : Catch ex As Exception : End Try

            Try
                With ws.PageSetup
                    .LeftMargin = Globals.xl.InchesToPoints(0.25)
                    .RightMargin = Globals.xl.InchesToPoints(0.25)
                    .TopMargin = Globals.xl.InchesToPoints(0.75)
                    .BottomMargin = Globals.xl.InchesToPoints(0.75)
                    .HeaderMargin = Globals.xl.InchesToPoints(0.3)
                    .FooterMargin = Globals.xl.InchesToPoints(0.3)

                    .PrintHeadings = False
                    .PrintGridlines = False
                    .PrintComments = Excel.XlPrintLocation.xlPrintNoComments
                    .PrintErrors = Excel.XlPrintErrors.xlPrintErrorsDisplayed
                    .CenterHorizontally = False
                    .CenterVertically = False
                    .FirstPageNumber = Excel.Constants.xlAutomatic
                    .Orientation = Excel.XlPageOrientation.xlPortrait
                    .Order = Excel.XlOrder.xlDownThenOver
                    .Zoom = 100
                    .ScaleWithDocHeaderFooter = True
                    .AlignMarginsHeaderFooter = True

                    .OddAndEvenPagesHeaderFooter = False
                    .DifferentFirstPageHeaderFooter = False
                    .LeftHeader = Nothing
                    .CenterHeader = Nothing
                    .RightHeader = Nothing

                    .LeftFooter = Nothing
                    .CenterFooter = Nothing
                    ' &P is the page number and &N the page count, giving, for example, "Page:
                    ' 3/10" when the resource reads "Page".
                    .RightFooter = My.Resources.Report_Headers_Page & ": &P/&N"


                    .EvenPage.LeftHeader.Text = Nothing
                    .EvenPage.CenterHeader.Text = Nothing
                    .EvenPage.RightHeader.Text = Nothing
                    .EvenPage.LeftFooter.Text = Nothing
                    .EvenPage.CenterFooter.Text = Nothing
                    .EvenPage.RightFooter.Text = Nothing
                    .FirstPage.LeftHeader.Text = Nothing
                    .FirstPage.CenterHeader.Text = Nothing
                    .FirstPage.RightHeader.Text = Nothing
                    .FirstPage.LeftFooter.Text = Nothing
                    .FirstPage.CenterFooter.Text = Nothing
                    .FirstPage.RightFooter.Text = Nothing
                End With
                ws.DisplayPageBreaks = False
            Catch ex As Exception
            End Try

            Try : Globals.xl.PrintCommunication = True : Catch ex As Exception : End Try
        End Sub
        ''' <summary>
        ''' Sends the margins, no headings, gridlines or comments, a zoom of 93 for databases or 100
        ''' otherwise, and the page footer through the PAGE.SETUP macro. The sheet is activated
        ''' first.
        ''' </summary>
        Private Sub PagePrintSetupXL12(ws As Excel.Worksheet, Optional isDB As Boolean = False)

            With ws
                .Activate()

                PageSetupXL4M("0.75", "0.25", "0.5", "0.5", "0.25", "0.25", "0", "0", "0", If(isDB, "93", "100"),,,,,,
                   My.Resources.Report_Headers_Page & ": &P/&N")

                .DisplayPageBreaks = False
            End With
        End Sub
        ''' <summary>
        ''' Builds and runs a PAGE.SETUP macro call from optional string arguments. Each argument is
        ''' written raw into the call, and Nothing becomes an empty, omitted argument.
        ''' </summary>
        Private Sub PageSetupXL4M(
    Optional LeftMarginInches$ = Nothing,
    Optional RightMarginInches$ = Nothing,
    Optional TopMarginInches$ = Nothing,
    Optional BottomMarginInches$ = Nothing,
    Optional HeaderMarginInches$ = Nothing,
    Optional FooterMarginInches$ = Nothing,
    Optional PrintHeadings$ = Nothing,
    Optional PrintGridlines$ = Nothing,
    Optional PrintComments$ = Nothing,
    Optional Zoom$ = Nothing,
    Optional LeftHead$ = Nothing,
    Optional CenterHead$ = Nothing,
    Optional RightHead$ = Nothing,
    Optional LeftFoot$ = Nothing,
    Optional CenterFoot$ = Nothing,
    Optional RightFoot$ = Nothing,
    Optional CenterHorizontally$ = Nothing,
    Optional CenterVertically$ = Nothing,
    Optional Orientation$ = Nothing,
    Optional PaperSize$ = Nothing,
    Optional PrintQuality$ = Nothing,
    Optional FirstPageNumber$ = Nothing,
    Optional Order$ = Nothing,
    Optional Draft$ = Nothing,
    Optional BlackAndWhite$ = Nothing)

            Dim hdr$ = String.Empty, ftr$ = String.Empty

            ' &L, &C and &R mark the left, center and right sections. The joined text is quoted,
            ' or left as Nothing when no section is set.
            If Not String.IsNullOrWhiteSpace(LeftHead) Then hdr &= $"&L{LeftHead}"
            If Not String.IsNullOrWhiteSpace(CenterHead) Then hdr &= $"&C{CenterHead}"
            If Not String.IsNullOrWhiteSpace(RightHead) Then hdr &= $"&R{RightHead}"
            If Not String.IsNullOrWhiteSpace(hdr) Then hdr = $"""{hdr}""" Else hdr = Nothing
            If Not String.IsNullOrWhiteSpace(LeftFoot) Then ftr &= $"&L{LeftFoot}"
            If Not String.IsNullOrWhiteSpace(CenterFoot) Then ftr &= $"&C{CenterFoot}"
            If Not String.IsNullOrWhiteSpace(RightFoot) Then ftr &= $"&R{RightFoot}"
            If Not String.IsNullOrWhiteSpace(ftr) Then ftr = $"""{ftr}""" Else ftr = Nothing

            ' The array follows PAGE.SETUP's positional order, not the parameter order of this
            ' method. For example, the version 12 call produces PAGE.SETUP(,"&RPage:
            ' &P/&N",0.75,0.25,0.5,0.5,0,0,,,,,100,,,,,0.25,0.25,0,).
            Dim arg$() = {hdr, ftr, LeftMarginInches, RightMarginInches, TopMarginInches, BottomMarginInches, PrintHeadings,
               PrintGridlines, CenterHorizontally, CenterVertically, Orientation, PaperSize, Zoom,
               FirstPageNumber, Order, BlackAndWhite, PrintQuality, HeaderMarginInches, FooterMarginInches,
               PrintComments, Draft}
            Dim com = String.Join("", {"PAGE.SETUP(", String.Join(",", arg), ")"})

            Globals.xl.ExecuteExcel4Macro(com)
        End Sub
#End Region

    End Class
End Namespace
