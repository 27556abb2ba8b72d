' Builds a comparison report for a project and writes it as an XML file, then optionally as an
' Excel workbook built from a template. The constructor first runs Initialize, which fills the
' serializable wrapper objects with file details, settings, compared pairs, ignored sheets and one
' entry per difference. Serialize then writes those fields to a timestamped file in the report
' folder. When the report setting asks for a workbook, CreateWorkbook opens the template, grows
' its tables to fit, and imports the same XML through the workbook's XML map. Excel's alerts,
' events, screen updating, interaction, cursor and calculation mode are switched off during that
' work and restored in a Finally block.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports Microsoft.Office.Interop

Namespace Report.Xml
<System.Runtime.InteropServices.ComVisible(False)>
Public Class Report
    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor; the same holds for each wrapper
    ''' class below.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(prj As Project)
        Initialize(prj)

        'Ako nisu promjenjeni nullira ih
        prj.ReportWorkbook = Nothing
        prj.ReportXML = Nothing

        'Template
        Dim pth As String = System.IO.Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)

        ' If the stored template path equals the built-in path "Report .xlsx" next to the assembly
        ' (ignoring case), the setting is cleared. The default Report.xltx is then used and custom
        ' stays False.
        If String.Equals(My.Settings.ReportTemplate, IO.Path.Combine(pth, "Report .xlsx"), StringComparison.OrdinalIgnoreCase) Then
            My.Settings.ReportTemplate = Nothing
        End If

        Schema = IO.Path.Combine(pth, "report.xsd")
        Dim templ As String = IO.Path.Combine(pth, "Report.xltx")
        ' When custom is True, CreateWorkbook skips localization, does not rename the XML
        ' connection, and does not hide the database columns.
        Dim custom As Boolean     'Da li je korišćen custom template
        If Not String.IsNullOrEmpty(My.Settings.ReportTemplate) Then
            custom = True
            templ = My.Settings.ReportTemplate
        End If

        ' An empty folder setting is replaced by the default and kept in the settings, so later
        ' runs read the same folder.
        If String.IsNullOrEmpty(My.Settings.ReportFolder) Then
            My.Settings.ReportFolder = My.Settings.ReportFolderDefault
        End If

        Dim fld As String = My.Settings.ReportFolder
        If Not IO.Directory.Exists(fld) Then
            IO.Directory.CreateDirectory(fld)
        End If
        ' The prefix is the resource text, the source file name and the target file name, each
        ' without extension and each followed by an underscore. For example, "Report", "A.xlsx"
        ' and "B.xlsx" give "Report_A_B_".
        Dim pref As String = String.Format("{0}_{1}_{2}_", My.Resources.Report_Info_Report,
                                                           IO.Path.GetFileNameWithoutExtension(prj(SideID.src).Name),
                                                           IO.Path.GetFileNameWithoutExtension(prj(SideID.tgt).Name))
        Dim pathValid As String = IO.Path.Combine(fld, pref & String.Format("{0:yyyyMMdd_HHmmss}.xml", Now))
        ' The temp copy has no timestamp, so a second run for the same pair of files overwrites it
        ' (File.Copy is called with overwrite True).
        Dim pathTmp As String = IO.Path.Combine(IO.Path.GetTempPath, pref & ".xltx")

        'Serialize valid XML 
        Serialize(pathValid)

        prj.ReportXML = pathValid
        ' Only the absolute value of the setting is compared, so both the positive and the negated
        ' XmlWorkbook value lead to workbook creation.
        If Math.Abs(CInt(prj.Settings.Report)) = ReportType.XmlWorkbook Then

            Dim msg As String

            ' Under interop a missing template throws. In the interactive case only a message is
            ' shown and execution continues into the copy below.
            If Not IO.File.Exists(templ) Then
                msg = String.Format("Report template not found. See registry:ReportTemplate.{0}{1}", vbLf, templ)
                If Application.CalledFromInterop Then
                    Throw New Exception(msg)
                Else
                    UI.Msg(msg, UI.Owner.Excel, Windows.MessageBoxImage.Error, Windows.MessageBoxButton.OK, Windows.MessageBoxResult.OK, "Dorveren 11")
                End If
            End If

            Try    'PR-4620 xlt template is protected against copy.
                ' Workbooks.Add is later given pathTmp, so Excel creates a new workbook based on
                ' this copy rather than opening the template itself.
                IO.File.Copy(templ, pathTmp, True)
            Catch ex As Exception
                pathTmp = templ
            End Try

            'PR-4123 Ako radi nad već open izveštajem.

            If UI.IsOpen AndAlso xl.Visible AndAlso xl.IsSDI Then prj.Window(SideID.src).Activate()

            'Create Workbook
            prj.ReportWorkbook = CreateWorkbook(pathValid, pathTmp, custom)
            ' Removes the temp copy once the workbook exists; a failed delete is ignored.
            Try
                IO.File.Delete(pathTmp)
            Catch ex As Exception

            End Try
        End If

    End Sub

#Region "Wrapper Classes"

    ''' <summary>
    ''' Serialized as the Info element. CreatedOn and CreatedBy become attributes, and each list is
    ''' written as an array whose items are named Pair or Sheet. The lists start empty, so the
    ''' arrays are written even when Initialize leaves the ignored sheets unset.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class InfoWrapper
        <XmlAttribute> Public CreatedOn As DateTime
        <XmlAttribute> Public CreatedBy As String
        Public SrcFile As FileWrapper
        Public TgtFile As FileWrapper
        Public Settings As SettingWrapper
        <XmlArrayItem("Pair")> Public Compared As New List(Of PairWrapper)
        <XmlArrayItem("Sheet")> Public IgnoredSrc As New List(Of String)
        <XmlArrayItem("Sheet")> Public IgnoredTgt As New List(Of String)
        Public Sub New()

        End Sub
    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class FileWrapper
        Public [File] As String
        Public Directory As String
        Public [Date] As Date
        Public Author As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the workbook path through GetOneDriveLocalPath and splits it into file name and
        ''' folder. Last save time and author come from the built-in document properties, each
        ''' guarded on its own so that one failure does not block the other.
        ''' </summary>
        Public Sub New(fs As Files.FileSide)
            Dim path As String = fs.Workbook.FullName.GetOneDriveLocalPath(True)
            [File] = IO.Path.GetFileName(path)
            Directory = IO.Path.GetDirectoryName(path)
            Try
                [Date] = CDate(CType(fs.Workbook.BuiltinDocumentProperties("Last Save Time"), Microsoft.Office.Core.DocumentProperty).Value)
            Catch ex As Exception
                ' In VB, Nothing for a Date is DateTime.MinValue, so a missing save time is still
                ' serialized as a value.
                [Date] = Nothing
            End Try

            Try
                Author = CStr(CType(fs.Workbook.BuiltinDocumentProperties("Author"), Microsoft.Office.Core.DocumentProperty).Value)
            Catch ex As Exception
                Author = "N/A"
            End Try
        End Sub

    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class PairWrapper
        <XmlAttribute> Public ID As String
        <XmlAttribute, DefaultValue(0)> Public Diffs As Integer
        Public SrcSheet As String
        Public TgtSheet As String

        Sub New()
        End Sub

        ''' <summary>
        ''' idx is the 1-based pair number formatted to at least three digits, for example 7 gives
        ''' "p007" and 1234 gives "p1234". Diffs is the sum of Count over the pair's Object results.
        ''' Because of DefaultValue(0), the Diffs attribute is left out of the XML when it is zero.
        ''' </summary>
        Sub New(idx As Integer, p As Pair)
            ID = String.Format("p{0:000}", idx)
            Diffs = p.Results(ResultType.[Object]).Sum(Function(e) e.Count)
            SrcSheet = p.Source.DisplayName
            TgtSheet = p.Target.DisplayName
        End Sub

    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class SettingWrapper
        Public Content As String = ""
        Public Formats As String = ""
        Public Filters As String = ""
        <DefaultValue(0.0)> Public FilterTolerance As Double
        <DefaultValue("")> Public FilterPattern As String
        <DefaultValue("")> Public FilterEquivalents As String

        Sub New()
        End Sub

        ''' <summary>
        ''' Each text field stays empty unless its setting is in use. For formats and filters the
        ''' Active flag is masked out before the remaining flags are turned into text, so that flag
        ''' never shows in the report. The DefaultValue attributes drop a zero tolerance and empty
        ''' pattern or equivalents from the XML.
        ''' </summary>
        Sub New(s As Settings)

            If s.Contents > 0 Then
                Content = Converters.ResourceEnumConverterBase.ConvertToString(DirectCast(s.Contents, System.[Enum]), True)
            End If

            If s.FormatIsActive Then
                Formats = Converters.ResourceEnumConverterBase.ConvertToString(DirectCast(s.Formats And Not FormatFlag.Active, System.[Enum]), True)
            End If

            If s.FilterIsActive Then
                Filters = Converters.ResourceEnumConverterBase.ConvertToString(DirectCast(s.Filters And Not FilterFlag.Active, System.[Enum]), True)
            End If

            FilterTolerance = s.FilterTolerance
            FilterPattern = s.XMLFilterPattern
            FilterEquivalents = s.XMLFilterEquivalents

        End Sub
    End Class

    ''' <summary>
    ''' One difference row. Its ID is built from the pair index, so every result of a pair carries
    ''' the same ID as that pair's PairWrapper in Info.Compared.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class ResultWrapper
        <XmlAttribute> Public ID As String
        <XmlAttribute> Public Grp As ResultType
        Public DBKey As String
        Public DBFld As String
        Public SrcAddr As String
        Public TgtAddr As String
        Public SrcType As DataType
        ''' <summary>
        ''' XmlSerializer writes SrcType only when SrcTypeSpecified is True; the same applies to
        ''' TgtType and TgtTypeSpecified.
        ''' </summary>
        <XmlIgnore> Public Property SrcTypeSpecified As Boolean
        Public TgtType As DataType
        <XmlIgnore> Public Property TgtTypeSpecified As Boolean
        Public SrcValue As Object
        Public TgtValue As Object
        Const pattD As String = "yyyy-MM-dd"
        Const pattDT As String = "yyyy-MM-dd HH:mm:ss"


        Sub New()
        End Sub

        ''' <summary>
        ''' Addresses default to an empty string when missing. The constructor does not convert or
        ''' check the values themselves beyond the date handling below.
        ''' </summary>
        Sub New(idx As Integer, rslt As IResult, convertDate As Boolean)
            ID = String.Format("p{0:000}", idx)
            Grp = rslt.Type
            SrcAddr = If(rslt.Source.Adr, "")
            TgtAddr = If(rslt.Target.Adr, "")
            SrcValue = rslt.Source.Value
            TgtValue = rslt.Target.Value
            ' The database key and field are taken from the source side when it has them,
            ' otherwise from the target side.
            DBKey = If(rslt.Source.Key, rslt.Target.Key)
            DBFld = If(rslt.Source.Fld, rslt.Target.Fld)

            ' Data types are emitted only for Object_Value and Object_Row results. Only those
            ' results can have a date turned into text.
            Select Case rslt.Type
                Case ResultType.Object_Value, ResultType.Object_Row
                    SrcType = rslt.Source.DataType
                    TgtType = rslt.Target.DataType
                    SrcTypeSpecified = True
                    TgtTypeSpecified = True
                    If convertDate Then
                        If SrcType = DataType.Date Then
                            Dim dt As Date = CDate(SrcValue)
                            ' A date whose time of day is zero is written as yyyy-MM-dd. Any other
                            ' date is written as yyyy-MM-dd HH:mm:ss.
                            SrcValue = dt.ToString(If(dt.TimeOfDay = TimeSpan.Zero, pattD, pattDT))
                        End If
                        If TgtType = DataType.Date Then
                            Dim dt As Date = CDate(TgtValue)
                            TgtValue = dt.ToString(If(dt.TimeOfDay = TimeSpan.Zero, pattD, pattDT))
                        End If
                    End If
            End Select

        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Serialized as the xsi:noNamespaceSchemaLocation attribute on the root element, pointing at
    ''' report.xsd next to the assembly.
    ''' </summary>
    <XmlAttribute("noNamespaceSchemaLocation", [Namespace]:="http://www.w3.org/2001/XMLSchema-instance")> Public Schema As String
    <XmlElement("Info")> Public Info As New InfoWrapper()
    <XmlArrayItem("Result")> Public Results As New List(Of ResultWrapper)

#Region "Private"

    Private Sub Initialize(prj As Project)

        ' The round trip through a string in the current culture drops fractions of a second from
        ' the time stamp.
        Info.CreatedOn = Date.Parse(Now().ToString)
        Info.CreatedBy = My.Application.Info.Version.ToString
        Info.SrcFile = New FileWrapper(prj.Files.Source)
        Info.TgtFile = New FileWrapper(prj.Files.Target)
        Info.Settings = New SettingWrapper(prj.Settings)

        ' Ignored sheets are worked out only for automatic pairing. With manual pairs both lists
        ' stay empty.
        If Not prj.Pairs.IsManual Then
            Dim heads = prj.Pairs.Select(Function(p) New Tuple(Of String, String)(p(SideID.src).SheetName, p(SideID.tgt).SheetName))

            Dim matcheds = prj.Pairs.matcher.Matched(MatchScope.All, prj.Pairs.MatchProperty).Select(Function(p) New Tuple(Of String, String)(p.Source, p.Target))
            ' Ignored source sheets are the matcher's matches that are absent from the project's
            ' pairs, plus the matcher's unmatched source sheets, with duplicates removed. Except
            ' compares the tuples by value, so a pair counts as present only when both sheet names
            ' match.
            Info.IgnoredSrc = (matcheds.Except(heads).Select(Function(p) p.Item1).Concat(prj.Pairs.matcher.Unmatched(SideID.src).Select(Function(s) s.Name))).Distinct.ToList
            Info.IgnoredTgt = (matcheds.Except(heads).Select(Function(p) p.Item2).Concat(prj.Pairs.matcher.Unmatched(SideID.tgt).Select(Function(s) s.Name))).Distinct.ToList
        End If

        ' idx links the results of each pair to its PairWrapper. It starts at 1 and goes up once
        ' per pair.
        Dim idx As Integer = 1
        Dim convertDate As Boolean = My.Settings.ReportXmlConvertDates
        For Each pair In prj.Pairs
            ' The lambda captures idx, but AddRange enumerates the query at once, so every result
            ' gets the current pair's number before idx is incremented.
            Results.AddRange(pair.Results(ResultType.Object).Select(Function(rslt) New ResultWrapper(idx, rslt, convertDate)))
            Info.Compared.Add(New PairWrapper(idx, pair))
            idx = idx + 1
        Next
    End Sub

    Private Sub Serialize(filename As String)
        Using xw As System.Xml.XmlWriter = XMLAuthor(filename, True, False)
            ' FromTypes returns one serializer per type passed in; element 0 is the serializer for
            ' Report.
            XmlSerializer.FromTypes(New Type() {GetType(Report)})(0).Serialize(xw, Me, XMLReportNameSpace())
        End Using
    End Sub

    ''' <summary>
    ''' Returns the new workbook, or Nothing if anything fails before Workbooks.Add succeeds,
    ''' because every exception is caught here. Each Excel setting is changed only if it is not
    ''' already in the wanted state, and the Finally block restores it under the same test.
    ''' </summary>
    Private Function CreateWorkbook(pathXml As String, pathTmp As String, custom As Boolean) As Excel.Workbook
        Dim impTruncated As Boolean
        Dim reportTarget As Excel.Workbook = Nothing
        Dim calc As Excel.XlCalculation = xl.Calculation
        Dim mouse As Excel.XlMousePointer = xl.Cursor
        Dim alert As Boolean = xl.DisplayAlerts
        Dim events As Boolean = xl.EnableEvents
        Dim interact As Boolean = xl.Interactive
        Dim updating As Boolean = xl.ScreenUpdating

        Try
            Status(My.Resources.Report_Info_Progress, Nothing, -1, -1)
            If alert Then
                xl.DisplayAlerts = False
            End If
            If events Then
                xl.EnableEvents = False
            End If
            If updating Then
                xl.ScreenUpdating = False
            End If
            If interact Then
                xl.Interactive = False
            End If

            If mouse <> Excel.XlMousePointer.xlWait Then xl.Cursor = Excel.XlMousePointer.xlWait
            If calc <> Excel.XlCalculation.xlCalculationManual Then xl.Calculation = Excel.XlCalculation.xlCalculationManual

            Dim phwnd As IntPtr
            Dim placement As NativeMethods.RECT

            ' placement keeps the window position read before ShrinkFromEdge is called on place.
            ' phwnd is set only when that call returns True, so the position is restored after
            ' Workbooks.Add only in that case.
            If UI.IsOpen AndAlso xl.Visible AndAlso xl.IsSDI Then

                placement = NativeMethods.GetWindowPlace(xl.Handle).normalPosition
                Dim place = placement
                If place.ShrinkFromEdge Then
                    phwnd = xl.Handle
                    NativeMethods.SetWindowPlace(phwnd, place, NativeMethods.SW.ShowNoActivate)
                End If
            End If

            ' Create Workbook
            reportTarget = xl.Workbooks.Add(pathTmp)

            If phwnd <> IntPtr.Zero Then NativeMethods.SetWindowPlace(phwnd, placement, NativeMethods.SW.ShowNoActivate)

            If Not custom Then
                ' Localization
                Localize(reportTarget)
            End If

            ' The template must have the info sheet first and the data sheet second.
            Dim wksInfo = DirectCast(reportTarget.Worksheets(1), Excel.Worksheet)
            Dim wksData = DirectCast(reportTarget.Worksheets(2), Excel.Worksheet)
            Try
                ' The resize assumes each template table holds a header and one data row, so
                ' counts above one grow the table to header plus count rows. tblResults is resized
                ' in place, while the info tables go through ResizeList, which first inserts rows
                ' so that content below is not overwritten. Errors here, such as a table name
                ' missing in a custom template, are swallowed so the import still runs.
                If Results.Count > 1 Then
                    wksData.ListObjects("tblResults").Resize(wksData.ListObjects("tblResults").Range.Resize(Results.Count + 1))
                End If
                If Info.Compared.Count > 1 Then
                    ResizeList(wksInfo.ListObjects("tblSheets"), Info.Compared.Count)
                End If
                If Info.IgnoredSrc.Count > 1 Then
                    ResizeList(wksInfo.ListObjects("tblSheetsSrc"), Info.IgnoredSrc.Count)
                End If
                If Info.IgnoredTgt.Count > 1 Then
                    ResizeList(wksInfo.ListObjects("tblSheetsTgt"), Info.IgnoredTgt.Count)
                End If
            Catch ex As Exception

            End Try
            With reportTarget.XmlMaps("Report_Map")
                .AdjustColumnWidth = False
                .PreserveNumberFormatting = True
                .PreserveColumnFilter = True
                .ShowImportExportValidationErrors = False
                ' A truncated import is recorded and reported after Excel's state is restored.
                ' Success and validation failure need no action here, since validation errors are
                ' not shown.
                Select Case .Import(Url:=pathXml)
                    Case Excel.XlXmlImportResult.xlXmlImportElementsTruncated
                        impTruncated = True
                    Case Excel.XlXmlImportResult.xlXmlImportSuccess
                    Case Excel.XlXmlImportResult.xlXmlImportValidationFailed
                End Select

                If Not custom Then
                    .WorkbookConnection.Name = "Imported_Xml"

                    ' Columns E and F hold the database key and field, per the header order
                    ' written in Localize. They are hidden when no pair is a database pair.
                    If Not sy.ActiveProject.Pairs.HasDBpairs Then
                        wksData.Range("E:F").EntireColumn.Hidden = True
                    End If
                End If
            End With

            ' The imported date values are text, so ConvertData turns them back into cell values.
            If My.Settings.ReportXmlConvertDates Then
                ConvertData(wksData.ListObjects("tblResults"))
            End If

        Catch ex As Exception

        Finally
            If interact Then
                xl.Interactive = True
            End If

            If alert Then
                xl.DisplayAlerts = True
            End If
            If events Then
                xl.EnableEvents = True
            End If
            If updating Then
                xl.ScreenUpdating = True
            End If

            If mouse <> Excel.XlMousePointer.xlWait Then xl.Cursor = mouse
            If calc <> Excel.XlCalculation.xlCalculationManual Then xl.Calculation = calc
            ' Whether the original mode was manual or manual was forced and not undone, one
            ' recalculation is run so the imported data is calculated.
            If xl.Calculation = Excel.XlCalculation.xlCalculationManual Then xl.Calculate()

            If impTruncated AndAlso UI.IsOpen Then
                UI.Msg("XML Import Truncated. Too many rows.", UI.Owner.Excel, Windows.MessageBoxImage.Error, Windows.MessageBoxButton.OK, Windows.MessageBoxResult.OK, "Dorveren 11")
            End If
        End Try

        Return reportTarget
    End Function

    ''' <summary>
    ''' Columns 9 and 10 of tblResults are the source and target type columns, and i + 2 gives the
    ''' matching value columns 11 and 12. For each type the column is filtered to "dat", then to
    ''' "bln". When more than the header stays visible, the visible value cells are rewritten with
    ''' their own formula text so Excel parses the text again.
    ''' </summary>
    Private Sub ConvertData(lst As Excel.ListObject)

        lst.AutoFilter.ShowAllData()
        For i As Integer = 9 To 10 Step 1
            Try
                For Each t As String In {"dat", "bln"}    'PR-4871
                    lst.Range.AutoFilter(Field:=i, Criteria1:=t)

                    If lst.ListColumns(i).Range.SpecialCells(Excel.XlCellType.xlCellTypeVisible).Count > 1 Then
                        Dim rng = lst.ListColumns(i + 2).DataBodyRange.SpecialCells(Excel.XlCellType.xlCellTypeVisible)
                        rng.Value = rng.Formula   'Conversion done here
                    End If
                Next
            Catch ex As Exception

            Finally
                ' The filter on this field is cleared even after an error, so the next column
                ' starts unfiltered.
                lst.Range.AutoFilter(Field:=i)
            End Try
        Next
    End Sub

    Private Sub Localize(wkb As Excel.Workbook)
        ' With On Error Resume Next, a cell or name the template lacks only skips that one
        ' assignment. The cell addresses below are tied to the built-in template layout.
        On Error Resume Next

        Dim wksInfo = DirectCast(wkb.Worksheets(1), Excel.Worksheet)
        Dim wksData = DirectCast(wkb.Worksheets(2), Excel.Worksheet)

        wksInfo.Name = My.Resources.Report_Info_Sheet1
        wksData.Name = My.Resources.Report_Info_Sheet2

        ' The workbook name hlCaption is redefined to hold the resource text.
        wkb.Names.Item("hlCaption").RefersToR1C1 = String.Format("{0}", My.Resources.Report_Info_File)

        wksInfo.Range("A1").Formula = My.Resources.Report_Title_Name
        wksInfo.Range("D1").Formula = My.Resources.Report_Title_Brand

        If sy.License.Edition = Licensing.Editions.Evaluation Then
            wksInfo.Range("A3").Formula = My.Resources.Report_Info_Restriction
            wksInfo.Range("A3").RowHeight = 30
            wksInfo.Range("A3").VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
        End If

        '10.maj 2016 Bug in 1605 version (PR-5013)
        wksInfo.Range("A4").Formula = My.Resources.SelectWorkbooksSource
        wksInfo.Range("A10").Formula = My.Resources.SelectWorkbooksTarget

        wksInfo.Range("A16").Formula = My.Resources.Report_Settings_Title
        wksInfo.Range("A23").Formula = My.Resources.Report_Table_Compared
        wksInfo.Range("A27").Formula = My.Resources.Report_Table_Ignored

        wksInfo.Range("A6:A8").Formula = New String(,) {{My.Resources.Report_Info_Directory},
                                                        {My.Resources.Report_Info_LastSaved},
                                                        {My.Resources.Report_Info_Author}}
        wksInfo.Range("A12:A14").Formula = New String(,) {{My.Resources.Report_Info_Directory}, {My.Resources.Report_Info_LastSaved}, {My.Resources.Report_Info_Author}}
        wksInfo.Range("A17:A21").Formula = New String(,) {{My.Resources.Report_Settings_CompareContent}, {My.Resources.Report_Settings_CompareFormats},
                                                          {My.Resources.Report_Settings_Filter}, {My.Resources.Report_Settings_FilterTolerance}, {My.Resources.Report_Settings_FilterEquivalents}}
        ' Headers for the Compared table, in the same order as the PairWrapper fields.
        wksInfo.Range("A24:D24").Formula = New String() {My.Resources.Report_Xml_ID, My.Resources.Report_Info_Diffs, My.Resources.Report_Info_SrcSheet, My.Resources.Report_Info_TgtSheet}
        wksInfo.Range("c28:D28").Formula = New String() {My.Resources.Report_Info_SrcSheet, My.Resources.Report_Info_TgtSheet}

        ' This column order must match the indices in ConvertData and the E:F hiding in
        ' CreateWorkbook.
        wksData.Range("A1:L1").Formula = New String() {My.Resources.Report_Xml_SrcWks,
                                                       My.Resources.Report_Xml_TgtWks,
                                                       My.Resources.Report_Xml_ID,
                                                       My.Resources.Report_Xml_Grp,
                                                       My.Resources.Report_Xml_DBKey,
                                                       My.Resources.Report_Xml_DBFld,
                                                       My.Resources.Report_Xml_SrcAddr,
                                                       My.Resources.Report_Xml_TgtAddr,
                                                       My.Resources.Report_Xml_SrcType,
                                                       My.Resources.Report_Xml_TgtType,
                                                       My.Resources.Report_Xml_SrcValue,
                                                       My.Resources.Report_Xml_TgtValue}

    End Sub

    ''' <summary>
    ''' Inserts cnt - 1 rows directly below the table, shifting the cells below down, then resizes
    ''' the table to header plus cnt rows. For example, cnt = 3 inserts 2 rows and gives a 4-row
    ''' table. Errors are ignored.
    ''' </summary>
    Private Sub ResizeList(lst As Excel.ListObject, cnt As Integer)

        Try
            lst.Range.Offset(lst.Range.Rows.Count).Resize(cnt - 1).Insert(Excel.XlInsertShiftDirection.xlShiftDown, False)
            lst.Resize(lst.Range.Resize(cnt + 1))
        Catch ex As Exception
        End Try

    End Sub

#End Region


End Class
End Namespace
