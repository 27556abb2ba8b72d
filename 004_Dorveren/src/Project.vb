Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The compare session: the two workbooks (Files), the Settings and the sheet Pairs, with the
''' results view and the reports. The application holds one active project (sy.ActiveProject).
''' </summary>
<ComVisible(False)>
Public Class Project
    Inherits ObservableBase
    Implements IDisposable

    Public Delegate Sub ProgressEventHandler(perc As Double)
    Public Event Progress As ProgressEventHandler
    Public Event ExecProgress(p As Pair, stage As ExecuteStage, done As Double)

    ''' <summary>
    ''' Created once in New and never reassigned; Files and Pairs receive this project so they can
    ''' reach it.
    ''' </summary>
    Private ReadOnly _settings As Settings
    Private ReadOnly _files As Files
    Private ReadOnly _pairs As Pairs

    ''' <summary>
    ''' Files and Pairs get Me while the constructor is still running, after Settings already
    ''' exists.
    ''' </summary>
    Public Sub New()
        _settings = New Settings
        _files = New Files(Me)
        _pairs = New Pairs(Me)
    End Sub

#Region " Shared "
    ''' <summary>
    ''' Creates a new project with the saved defaults (settings and matching) and makes it the
    ''' active project.
    ''' </summary>
    Public Shared Sub Create()
        Dim p As New Project
        p.Settings.Load(Nothing)
        With p.Pairs
            ' The saved settings are plain integers cast to the enums; the cast does no range
            ' check.
            .MatchScope = CType(My.Settings.MatchScope, MatchScope)
            .MatchProperty = CType(My.Settings.MatchProperty, MatchProperty)
            .MatchInclude = CType(My.Settings.MatchInclude, MatchIncludeFlag)
        End With
        ' Assigned last, so sy.ActiveProject only ever sees the project with settings and matching
        ' already set.
        sy.ActiveProject = p
    End Sub

    ''' <summary>
    ''' Reads a project file. Problems that leave the project usable (a workbook or pair that
    ''' cannot be loaded) are returned in message; the project is not activated.
    ''' </summary>
    Public Shared Function Open(fileName As String, ByRef message As String) As Project
        If String.IsNullOrWhiteSpace(fileName) Then Throw New ArgumentException("No project file given.")
        fileName = IO.Path.GetFullPath(fileName)
        ' A missing file or malformed XML throws here and reaches the caller (Load catches it),
        ' before _path or the recent entries change.
        Dim p = DeSerialize(File.ReadAllText(fileName), message)
        p._path = fileName
        ' The recent project and folder are recorded only after a successful parse.
        My.Settings.RecentProject = fileName
        My.Settings.RecentPath = IO.Path.GetDirectoryName(fileName)
        Return p
    End Function

    ''' <summary>Builds a project from its XML (ToString); the project is not activated.</summary>
    Public Shared Function DeSerialize(xml As String) As Project
        ' The public overload drops the problem message, so workbooks or pairs that fail to load
        ' go unreported.
        Return DeSerialize(xml, Nothing)
    End Function

    Private Shared Function DeSerialize(xml As String, ByRef message As String) As Project
        ' PreventArrange stays True while ReadXml adds files and pairs, and is reset once the
        ' project is built.
        Dim p As New Project With {.PreventArrange = True}
        message = p.ReadXml(XDocument.Parse(xml))
        p.PreventArrange = False
        Return p
    End Function

    ''' <summary>
    ''' Makes a project active at start: the last project (OpenOnStart Last), else a new one.
    ''' </summary>
    Public Shared Sub Load()
        ' File.Exists is False for an empty or unset RecentProject, so that case goes straight to
        ' Create.
        If My.Settings.OpenOnStart = OpenOnStart.Last AndAlso File.Exists(My.Settings.RecentProject) Then
            Try
                Dim msg As String = Nothing
                sy.ActiveProject = Open(My.Settings.RecentProject, msg)
                ' Any failure opening the last project, such as a missing workbook path or bad
                ' XML, is swallowed and falls through to a new project.
                Exit Sub
            Catch ex As Exception
            End Try
        End If
        Create()
    End Sub

    ''' <summary>
    ''' Swaps source and target of the active project: the workbooks and each pair's sides.
    ''' </summary>
    Public Shared Function Swap() As Boolean
        Dim p = sy.ActiveProject
        If p Is Nothing OrElse p.IsDisposed Then Return False
        ' Swapping is an XML round trip: serialize, exchange the side-specific elements, drop the
        ' workbooks, then read the document back, so pairs are rebuilt and checked against the
        ' reloaded workbooks.
        Dim doc = p.ToXDocument
        Dim prj = doc.Root.Element("Project")
        ' Only file names, sheet names and ranges change sides; WSOptions, DBKeys, DBRow and
        ' DBOptions stay with each pair.
        SwapElements(prj.Element("Files"), "FileName0", "FileName1")
        For Each e In prj.Element("Pairs").Elements("Pair")
            SwapElements(e, "Sheet0", "Sheet1")
            SwapElements(e, "Range0", "Range1")
        Next
        p.PreventArrange = True
        ' Cleared before the pairs are rebuilt by ReadXml.
        p.ActivePair = Nothing
        ' ReadXml only assigns non-empty file names, so without clearing, a side whose swapped
        ' name is empty would keep its old workbook.
        p.Files.Clear()
        p.ReadXml(doc)
        ' The problem text from ReadXml is discarded; only the validity of both workbooks is
        ' reported.
        Return p.Files.IsValid
    End Function

    Private Shared Sub SwapElements(parent As XElement, n0 As String, n1 As String)
        ' ToXDocument writes every element swapped here, so on the Swap path both are present; a
        ' missing one stays missing and its partner gets an empty value.
        Dim e0 = parent.Element(n0), e1 = parent.Element(n1)
        Dim v0 = e0?.Value
        If e0 IsNot Nothing Then e0.Value = If(e1?.Value, "")
        If e1 IsNot Nothing Then e1.Value = If(v0, "")
    End Sub
#End Region

#Region " Contained objects "
    Public ReadOnly Property Settings As Settings
        Get
            Return _settings
        End Get
    End Property

    Public ReadOnly Property Files As Files
        Get
            Return _files
        End Get
    End Property

    Public ReadOnly Property Pairs As Pairs
        Get
            Return _pairs
        End Get
    End Property

    Private _activePair As Pair
    Public Property ActivePair As Pair
        Get
            Return _activePair
        End Get
        Set(value As Pair)
            ' A reference comparison, so reassigning the same pair raises no change notification.
            If _activePair Is value Then Exit Property
            _activePair = value
            OnPropertyChanged(NameOf(ActivePair))
        End Set
    End Property

    Private _activeView As ResultsView
    Public ReadOnly Property ActiveView As ResultsView
        Get
            ' Created on first read; after Dispose it stays Nothing, because _isDisposed blocks
            ' recreation.
            If _activeView Is Nothing AndAlso Not _isDisposed Then _activeView = New ResultsView(Me)
            Return _activeView
        End Get
    End Property

    ''' <summary>
    ''' Default member, so project(SideID.src) is the same as Workbook(SideID.src).
    ''' </summary>
    Default Public ReadOnly Property Item(id As SideID) As Excel.Workbook
        Get
            Return _files(id).Workbook
        End Get
    End Property

    Public Function Workbook(id As SideID) As Excel.Workbook
        Return _files(id).Workbook
    End Function

    Public Function Window(id As SideID) As Excel.Window
        Return _files(id).Window
    End Function

    ''' <summary>
    ''' Set by DoReport for the Standard and Hyperlinks report kinds.
    ''' </summary>
    Public Property ReportWorkbook As Excel.Workbook
    Public Property ReportXML As String

    ''' <summary>The time each stage of the last run took.</summary>
    Friend ReadOnly cost As New Dictionary(Of ExecuteStage, TimeSpan)
#End Region

#Region " State "
    Private _isDisposed As Boolean
    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _isDisposed
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            Return Not _isDisposed AndAlso _files.IsValid AndAlso _pairs.IsValid
        End Get
    End Property

    Private _preventArrange As Boolean
    ''' <summary>
    ''' A plain flag with no change notification; ReadXml callers set it around rebuilding.
    ''' </summary>
    Public Property PreventArrange As Boolean
        Get
            Return _preventArrange
        End Get
        Set(value As Boolean)
            _preventArrange = value
        End Set
    End Property

    ''' <summary>
    ''' True only while Close is closing the workbooks, and reset in a Finally even if a close
    ''' fails.
    ''' </summary>
    Public Property AllowClose As Boolean

    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If _isSelected = value Then Exit Property
            _isSelected = value
            OnPropertyChanged()
        End Set
    End Property

    Private _isExecuting As Boolean
    Public Property IsExecuting As Boolean
        Get
            Return _isExecuting
        End Get
        Set(value As Boolean)
            If _isExecuting = value Then Exit Property
            _isExecuting = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Execute reads this before each pair and in every Compare callback, but never clears it; the
    ''' caller must reset it before the next run.
    ''' </summary>
    Public Property IsCancelled As Boolean

    ''' <summary>
    ''' Written by Execute, which raises the IsMapped notification itself, because the property has
    ''' no setter.
    ''' </summary>
    Friend _isMapped As Boolean
    Public ReadOnly Property IsMapped As Boolean
        Get
            Return _isMapped
        End Get
    End Property

    Private _executeScope As ExecuteScope
    Public Property ExecuteScope As ExecuteScope
        Get
            Return _executeScope
        End Get
        Set(value As ExecuteScope)
            If _executeScope = value Then Exit Property
            _executeScope = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>Overrides the undo answer of Close; Nothing uses My.Settings.</summary>
    Public Property UndoOverride As Boolean?

    ''' <summary>Clearing results also undoes the highlight (UndoOverride, else the saved answer; Ask keeps it).</summary>
    Public ReadOnly Property UndoHighlighting As Boolean
        Get
            ' One override answers both highlighting and outlining.
            If UndoOverride.HasValue Then Return UndoOverride.Value
            ' Both Ask and No give False here; Close deals with Ask through its dialog.
            Return My.Settings.UndoHighlighting = UndoResponse.Yes
        End Get
    End Property

    Public ReadOnly Property UndoOutlining As Boolean
        Get
            If UndoOverride.HasValue Then Return UndoOverride.Value
            Return My.Settings.UndoOutlining = UndoResponse.Yes
        End Get
    End Property

    Public ReadOnly Property HasHighlights As Boolean
        Get
            Return _pairs.Any(Function(p) p.Results.Status.IsHighlighted)
        End Get
    End Property

    Public ReadOnly Property HasOutlines As Boolean
        Get
            Return _pairs.Any(Function(p) p.Results.Status.IsOutlined)
        End Get
    End Property

    Private _path As String = String.Empty
    ''' <summary>The project file; empty until saved or opened.</summary>
    Public ReadOnly Property Path As String
        Get
            Return _path
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            ' For example, "C:\Work\Budget.xml" gives "Budget"; an unsaved project shows the
            ' product name.
            Return If(_path.Length = 0, My.Application.Info.ProductName, IO.Path.GetFileNameWithoutExtension(_path))
        End Get
    End Property

    ''' <summary>The pairs the next Execute processes: all, or the active one (ExecuteScope).</summary>
    Public Function TodoList() As IEnumerable(Of Pair)
        ' With Active scope but no active pair, every pair runs; ToList takes a snapshot, so later
        ' changes to Pairs don't affect a run in progress.
        If _executeScope = ExecuteScope.Active AndAlso _activePair IsNot Nothing Then Return {_activePair}
        Return _pairs.ToList
    End Function
#End Region

#Region " XML "
    ''' <summary>The project XML: Dorveren → Project → Files, Settings, Pairs.</summary>
    Public Overrides Function ToString() As String
        Return ToXDocument.ToString
    End Function

    Private Function ToXDocument() As XDocument
        ' Matching options come first, then the optional PasswordList, then one Pair element per
        ' pair in collection order.
        Dim pairs As New XElement("Pairs",
                                  New XElement("MatchScope", XmlCode(_pairs.MatchScope)),
                                  New XElement("MatchProperty", XmlCode(_pairs.MatchProperty)),
                                  New XElement("MatchInclude", XmlCode(_pairs.MatchInclude)))
        ' Passwords are written only when the ProjectPasswords setting is on and the list is not
        ' empty; ReadXml splits them on ";".
        If My.Settings.ProjectPasswords AndAlso _pairs.PasswordList.Count > 0 Then
            pairs.Add(New XElement("PasswordList", String.Join(";", _pairs.PasswordList)))
        End If
        For Each p In _pairs
            pairs.Add(New XElement("Pair",
                                   New XElement("Sheet0", p.Source.SheetName),
                                   New XElement("Sheet1", p.Target.SheetName),
                                   New XElement("Range0", p.Source.RangeAddr),
                                   New XElement("Range1", p.Target.RangeAddr),
                                   New XElement("WSOptions", XmlCode(p.WSOptions)),
                                   New XElement("DBKeys", p.DBKeys),
                                   New XElement("DBRow", p.DBRow),
                                   New XElement("DBOptions", XmlCode(p.DBOptions))))
        Next
        ' A Nothing file name is written as an empty element, which ReadXml treats as "no
        ' workbook".
        Return New XDocument(
            New XElement("Dorveren",
                New XElement("Project",
                    New XElement("Files",
                        New XElement("FileName0", If(_files.XMLFileName0, "")),
                        New XElement("FileName1", If(_files.XMLFileName1, ""))),
                    XElement.Parse(_settings.ToXml),
                    New XElement("ExecuteScope", XmlCode(_executeScope)),
                    pairs)))
    End Function

    ''' <summary>
    ''' Fills this project from the XML: files first (setting a file name clears the pairs), then
    ''' settings and pairs. Returns the problems met, or an empty string.
    ''' </summary>
    Private Function ReadXml(doc As XDocument) As String
        Dim msg As New List(Of String)
        ' Accepts both the Dorveren-wrapped document this class writes and a bare Project root.
        Dim prj = If(doc.Root.Name.LocalName = "Project", doc.Root, doc.Root.Element("Project"))
        If prj Is Nothing Then Throw New FormatException("The XML holds no Project.")

        Dim fls = prj.Element("Files")
        If fls IsNot Nothing Then
            ' A template without file names keeps none (setting a name always reloads).
            If Text(fls, "FileName0").Length > 0 Then _files.XMLFileName0 = Text(fls, "FileName0")
            If Text(fls, "FileName1").Length > 0 Then _files.XMLFileName1 = Text(fls, "FileName1")
            ' One message per side that names a file which failed to load, with the side's error
            ' text when it has one.
            For Each id As SideID In {SideID.src, SideID.tgt}
                Dim nm = Text(fls, If(id = SideID.src, "FileName0", "FileName1"))
                If nm.Length > 0 AndAlso Not _files(id).IsValid Then msg.Add($"Cannot load {nm}{If(_files(id).errMessage Is Nothing, "", ": " & _files(id).errMessage)}")
            Next
        End If

        Dim st = prj.Element("Settings")
        ' Settings receive their element as XML text.
        If st IsNot Nothing Then _settings.Load(st.ToString)
        Dim es = prj.Element("ExecuteScope")
        ' FromXmlCode throws FormatException on an unknown code; that exception leaves ReadXml
        ' instead of being collected into the message list.
        If es IsNot Nothing Then ExecuteScope = FromXmlCode(Of ExecuteScope)(es.Value)

        Dim prs = prj.Element("Pairs")
        If prs IsNot Nothing Then
            ' A missing element gives an empty code, which FromXmlCode turns into the enum's zero
            ' value.
            _pairs.MatchScope = FromXmlCode(Of MatchScope)(Text(prs, "MatchScope"))
            _pairs.MatchProperty = FromXmlCode(Of MatchProperty)(Text(prs, "MatchProperty"))
            _pairs.MatchInclude = FromXmlCode(Of MatchIncludeFlag)(Text(prs, "MatchInclude"))
            Dim pw = Text(prs, "PasswordList")
            ' Replaced only when the element holds text, so an absent list keeps the current
            ' passwords.
            If pw.Length > 0 Then _pairs.PasswordList = pw.Split(";"c).ToList
            ' Evaluated after the files are set: pairs are checked against real sheets only when
            ' both workbooks loaded; otherwise the project is treated as a template.
            Dim loaded As Boolean = _files.IsValid
            For Each e In prs.Elements("Pair")
                Dim s0 = Text(e, "Sheet0"), s1 = Text(e, "Sheet1"), r0 = Text(e, "Range0"), r1 = Text(e, "Range1")
                Dim wso = FromXmlCode(Of WSOptionFlag)(Text(e, "WSOptions"))
                Dim dbk = Text(e, "DBKeys")
                ' Val tolerates junk: "" gives 0 and "3x" gives 3.
                Dim dbr = CInt(Val(Text(e, "DBRow")))
                Dim dbo = FromXmlCode(Of DBOptionFlag)(Text(e, "DBOptions"))
                If loaded Then
                    Try
                        ' A pair that cannot be added, such as one whose sheet is not found, is
                        ' reported and skipped, and the remaining pairs still load.
                        _pairs.Add(s0, s1, r0, r1, wso, dbk, dbr, dbo)
                    Catch ex As Exception
                        msg.Add($"Pair {s0} | {s1}: {ex.Message}")
                    End Try
                Else
                    ' Without workbooks (a template) the pair is kept as written.
                    Dim p As New Pair(_pairs, s0, s1, r0, r1) With {.WSOptions = wso, .DBRow = dbr, .DBOptions = dbo, .DBKeys = dbk}
                    _pairs.Add(p)
                End If
            Next
            ' Protection is checked once, after all pairs exist, and only when workbooks are
            ' loaded and passwords are known.
            If loaded AndAlso _pairs.PasswordList.Count > 0 Then _pairs.VerifyProtection(Nothing, Nothing)
        End If
        ' Problems are joined with line feeds; with no problems the result is an empty string.
        Return String.Join(vbLf, msg)
    End Function

    Private Shared Function Text(parent As XElement, name As String) As String
        ' A missing element and a whitespace-only value both become an empty string.
        Return If(parent.Element(name)?.Value, String.Empty).Trim
    End Function

    ''' <summary>The XmlEnum code of an enum value; flag combinations are space-separated.</summary>
    Friend Shared Function XmlCode(value As [Enum]) As String
        Dim t = value.GetType
        Dim n As Long = Convert.ToInt64(value)
        ' Each public constant with its value and its XmlEnum name (else its field name); fields
        ' marked XmlIgnore are left out, so they are never written.
        Dim codes = t.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).
            Select(Function(f) New With {.Val = Convert.ToInt64(f.GetValue(Nothing)),
                                          .Code = If(CType(Attribute.GetCustomAttribute(f, GetType(XmlEnumAttribute)), XmlEnumAttribute)?.Name, f.Name),
                                          .Ignored = Attribute.IsDefined(f, GetType(XmlIgnoreAttribute))}).
            Where(Function(c) Not c.Ignored).ToList
        Dim exact = codes.FirstOrDefault(Function(c) c.Val = n)
        ' An exact match wins, including a zero value or a named combination.
        If exact IsNot Nothing Then Return exact.Code
        ' A non-flags value with no field is written as its number, for example "7".
        If Not t.IsDefined(GetType(FlagsAttribute), False) Then Return n.ToString
        ' For flags, each non-zero field whose bits are all set is listed: with a=1 and b=2, the
        ' value 3 (if no field equals 3) gives "a b".
        Return String.Join(" ", codes.Where(Function(c) c.Val <> 0 AndAlso (n And c.Val) = c.Val).Select(Function(c) c.Code))
    End Function

    ''' <summary>Reads an XmlEnum code (or space-separated codes of a flags enum); empty gives 0.</summary>
    Friend Shared Function FromXmlCode(Of T As Structure)(code As String) As T
        Dim n As Long = 0
        ' Each space-separated token is ORed in; for example, "a b" gives 3 and "7" gives 7, which
        ' matches XmlCode's numeric fallback.
        For Each part In If(code, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim f = GetType(T).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).
                FirstOrDefault(Function(x) If(CType(Attribute.GetCustomAttribute(x, GetType(XmlEnumAttribute)), XmlEnumAttribute)?.Name, x.Name) = part)
            If f IsNot Nothing Then
                n = n Or Convert.ToInt64(f.GetValue(Nothing))
            ElseIf IsNumeric(part) Then
                n = n Or CLng(part)
            Else
                Throw New FormatException($"'{part}' is no {GetType(T).Name} value.")
            End If
        Next
        ' Enum.ToObject does no validation, so undefined bit combinations pass through.
        Return CType([Enum].ToObject(GetType(T), n), T)
    End Function

    ''' <summary>
    ''' Writes the project XML to fileName; an empty name asks for one (Save As), which is refused
    ''' when called from COM or a batch.
    ''' </summary>
    Public Sub Save(fileName As String)
        If String.IsNullOrWhiteSpace(fileName) Then
            ' A COM or batch caller cannot answer a dialog, so it must pass a name.
            If Application.CalledFromInterop Then Throw New ArgumentException("No project file given.")
            fileName = AskFileName()
            If fileName Is Nothing Then Exit Sub
        End If
        ' Relative names resolve against the current directory, so the stored Path is absolute.
        fileName = IO.Path.GetFullPath(fileName)
        ' If the write fails, the exception leaves before _path and the recent entries change.
        File.WriteAllText(fileName, ToString())
        _path = fileName
        My.Settings.RecentProject = fileName
        My.Settings.RecentPath = IO.Path.GetDirectoryName(fileName)
        ' Both properties derive from _path, so both are announced.
        OnPropertyChanged(NameOf(Path))
        OnPropertyChanged(NameOf(Name))
    End Sub

    ''' <summary>The Save As dialog; Nothing when cancelled (kept apart so Save itself names no dialog type).</summary>
    Private Function AskFileName() As String
        ' The suggested name is Name, so an unsaved project proposes the product name.
        Using dlg As New SaveFileDialog With {
                .DefaultExt = ".xml", .Filter = "Project (*.xml)|*.xml", .FileName = Name,
                .InitialDirectory = If(_path.Length > 0, IO.Path.GetDirectoryName(_path), My.Settings.RecentPath)}
            Return If(dlg.ShowDialog() = DialogResult.OK, dlg.FileName, Nothing)
        End Using
    End Function

    ''' <summary>Loads both workbooks and the pairs again. True when both workbooks are valid.</summary>
    Public Function Reload() As Boolean
        If _isDisposed Then Return False
        ' The same round trip as Swap without exchanging sides: the current state is captured, the
        ' workbooks are dropped, and everything is read back.
        Dim doc = ToXDocument()
        PreventArrange = True
        ActivePair = Nothing
        _files.Clear()
        ReadXml(doc)
        Return _files.IsValid
    End Function
#End Region

#Region " Execute "
    Public Sub OnExecProgress(p As Pair, stage As ExecuteStage, done As Double)
        RaiseEvent ExecProgress(p, stage, done)
    End Sub

    Private Sub OnProgress(perc As Double)
        RaiseEvent Progress(perc)
    End Sub

    ''' <summary>
    ''' Compares each pair of TodoList (link, contents, formats), then reports, highlights and
    ''' outlines as Settings say. Progress runs from above 0 to below 1 while running and ends at 1.
    ''' A set IsCancelled stops the run; an exception from a Progress handler leaves it.
    ''' </summary>
    Public Sub Execute(firstRun As Boolean)
        If _isDisposed Then Throw New ObjectDisposedException("Project")
        ' A fixed list, so the pair count used in the progress maths cannot change during the run.
        Dim todo = TodoList().ToList
        cost.Clear()
        ' Reset so IsMapped reads False while the comparison is running.
        _isMapped = False
        Dim sw = Stopwatch.StartNew
        Dim lap As TimeSpan = TimeSpan.Zero
        ' Charges the time since the last call to the given stage: a callback at 1.2 s after a lap
        ' at 0.5 s adds 0.7 s to that stage and moves the lap to 1.2 s.
        Dim account = Sub(stage As ExecuteStage)
                          Dim now = sw.Elapsed
                          cost(stage) = If(cost.ContainsKey(stage), cost(stage), TimeSpan.Zero) + (now - lap)
                          lap = now
                      End Sub
        Try
            ' A value just above 0, so listeners can tell that a run has started.
            OnProgress(0.00001)
            OnExecProgress(Nothing, ExecuteStage.Init, 0)
            For i As Integer = 0 To todo.Count - 1
                If IsCancelled Then Exit For
                Dim p = todo(i)
                ' A per-iteration copy for the lambda; a VB For variable captured in a closure is
                ' shared across iterations.
                Dim part As Integer = i
                ' Each run reads the sheets' current used ranges.
                p.UnloadObjects()
                p.Compare(firstRun, Function(stage As ExecuteStage, done As Double)
                                        account(stage)
                                        OnExecProgress(p, stage, done)
                                        ' Pairs share the first 90%: with 4 pairs and pair 1 half
                                        ' done, (1 + 0.5) / 4 × 0.9 = 0.3375; the clamp keeps the
                                        ' value strictly between 0 and 1, and 0.92, 0.95 and 0.98
                                        ' are left for report, highlight and outline.
                                        OnProgress(Math.Max(0.00001, Math.Min(0.99999, (part + done) / todo.Count * 0.9)))
                                        ' Returning False tells Compare to stop this pair.
                                        Return Not IsCancelled
                                    End Function)
            Next
            ' True if any compared pair mapped, even when the run was cancelled partway.
            _isMapped = todo.Any(Function(p) p.IsMapped)
            OnPropertyChanged(NameOf(IsMapped))
            ' A first run also reports, highlights and outlines as Settings say; a refresh only
            ' compares again.
            If firstRun AndAlso Not IsCancelled Then
                If _settings.Report <> ReportType.None Then
                    OnExecProgress(Nothing, ExecuteStage.Report, 0)
                    OnProgress(0.92)
                    DoReport()
                    account(ExecuteStage.Report)
                End If
                If _settings.Highlight <> HighlightType.None Then
                    OnExecProgress(Nothing, ExecuteStage.Highlight, 0)
                    OnProgress(0.95)
                    DoHighlight()
                    account(ExecuteStage.Highlight)
                End If
                If _settings.OutlineIsActive Then
                    OnExecProgress(Nothing, ExecuteStage.Outline, 0)
                    OnProgress(0.98)
                    DoOutline()
                    account(ExecuteStage.Outline)
                End If
            End If
        Finally
            ' Counts are refreshed even after an exception or a cancel; disposed pairs are
            ' skipped.
            For Each p In todo
                If Not p.IsDisposed Then p.Results.Counts.Refresh(ResultType.Object)
            Next
        End Try
        ' Complete and 1 are raised only when the run ends without an exception.
        OnExecProgress(Nothing, ExecuteStage.Complete, 1)
        OnProgress(1)
    End Sub

    ''' <summary>Applies the filter settings to the shown results and counts.</summary>
    Public Sub DoFilter()
        ' Recounting first means the view shows the filtered counts; a view that was never opened
        ' is not created here.
        DoCalc()
        If _activeView IsNot Nothing Then _activeView.Fill()
    End Sub

    ''' <summary>Recounts the results of every pair.</summary>
    Public Sub DoCalc()
        For Each p In _pairs
            p.Results.Counts.Refresh(ResultType.Object)
        Next
    End Sub

    ''' <summary>Builds the report Settings.Report selects; a negative one only where something differs.</summary>
    Public Sub DoReport()
        ' A negative Report is the conditional form of the same kind: Math.Abs maps it to the
        ' positive kind, and it is built only when some pair's Results(ResultType.NotSet) is
        ' non-empty.
        If _settings.Report < 0 AndAlso Not _pairs.Any(Function(p) p.Results(ResultType.NotSet).Any) Then Exit Sub
        Select Case Math.Abs(CInt(_settings.Report))
            Case ReportType.Standard, ReportType.Hyperlinks
                ReportWorkbook = New Report.Wkb.Report(Me).wkb
            Case ReportType.XmlWorkbook, ReportType.XmlOnly
                Dim r = New Report.Xml.Report(Me)
        End Select
    End Sub

    ''' <summary>Highlights the pairs to do; None (also the undo command's tag) undoes their highlight.</summary>
    Public Sub DoHighlight()
        For Each p In TodoList()
            If _settings.Highlight = HighlightType.None Then
                If p.Results.Status.IsHighlighted Then p.UndoHighlight()
            ElseIf p.IsMapped Then
                ' Only mapped pairs have positions to highlight; unmapped ones are skipped.
                p.Highlight()
            End If
        Next
    End Sub

    ''' <summary>Outlines the pairs to do; with outlining off, ungroups what it outlined.</summary>
    Public Sub DoOutline()
        For Each p In TodoList()
            If _settings.OutlineIsActive Then
                p.Outline(_settings.Outline)
            ElseIf p.Results.Status.IsOutlined Then
                p.UndoOutline()
            End If
        Next
    End Sub
#End Region

#Region " Close / Dispose "
    ''' <summary>
    ''' Clears the results (undoing highlight and outline as UndoHighlighting/UndoOutlining say)
    ''' and, with closeFiles, closes both workbooks without saving.
    ''' </summary>
    Public Sub Close(closeFiles As Boolean)
        If _isDisposed Then Exit Sub
        ActivePair = Nothing
        ' Asks only when something is actually highlighted or outlined and the saved answer is
        ' Ask.
        Dim askHl = HasHighlights AndAlso My.Settings.UndoHighlighting = UndoResponse.Ask
        Dim askOl = HasOutlines AndAlso My.Settings.UndoOutlining = UndoResponse.Ask
        ' Ask: the dialog's answers undo here; Clear then finds nothing left to undo.
        If Not UndoOverride.HasValue AndAlso Not Application.CalledFromInterop AndAlso (askHl OrElse askOl) Then
            Using dlg As New UndoDialog(Me)
                dlg.ShowDialog()
                For Each p In _pairs
                    ' Each checkbox is applied only to the kind that was asked about, so it cannot
                    ' undo where the setting was Yes or No.
                    If askHl AndAlso dlg.chkHighlight.Checked Then p.UndoHighlight()
                    If askOl AndAlso dlg.chkOutlining.Checked Then p.UndoOutline()
                Next
            End Using
        End If
        ' Each pair is cleared on its own; a failure in one does not stop the others.
        For Each p In _pairs
            Try
                p.Results.Clear()
            Catch ex As Exception
            End Try
        Next
        If closeFiles Then
            ' The workbooks are taken before Files.Clear drops them; Distinct closes a workbook
            ' used on both sides once, and IsNada leaves out absent sides.
            Dim wkbs = {_files.Source.Workbook, _files.Target.Workbook}.Where(Function(w) Not w.IsNada).Distinct.ToList
            AllowClose = True
            Try
                _files.Clear()
                For Each w In wkbs
                    w.Close(SaveChanges:=False)
                Next
            Finally
                AllowClose = False
            End Try
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Exit Sub
        ' Listeners are told while the project is still intact.
        If Me Is sy.ActiveProject Then sy.RaiseProjectDispose()
        Try
            ' Failures are swallowed so the view and the files are still released.
            _pairs.Clear(True)
        Catch ex As Exception
        End Try
        _activeView?.Dispose()
        _activeView = Nothing
        Try
            _files.UnloadObjects()
        Catch ex As Exception
        End Try
        ' Set last; from then on IsValid is False and ActiveView returns Nothing.
        _isDisposed = True
        OnPropertyChanged(NameOf(IsDisposed))
    End Sub
#End Region

    Private _interop As Interop.Project
    Friend Function ToInterop() As Interop.Project
        ' Created once and reused, so COM clients always get the same wrapper for this project.
        If _interop Is Nothing Then _interop = New Interop.Project(Me)
        Return _interop
    End Function

End Class
