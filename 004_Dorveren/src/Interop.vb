Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Sf = Dorveren.Interop.guids
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' A dual interface's vtable follows member declaration order. Adding members at the end is the
''' only change that keeps compiled COM clients working, and this applies to every dual interface
''' here.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid(Sf.iApplication)>
<Description("Interface for the Application")>
Public Interface _IVelrerenApplication

    ''' <summary>
    ''' DisplayUI has both a getter and a setter, so in this dual interface it takes two vtable
    ''' slots, both ahead of ActiveProject.
    ''' </summary>
    Property DisplayUI() As Boolean

    ''' <summary>
    ''' Per its Description, ActiveProject can return Nothing once the previous project has been
    ''' disposed, so COM callers should test the result before using it.
    ''' </summary>
    <Description("Returns the Active Project. If a previous project was disposed this will return Nothing.")>
    ReadOnly Property ActiveProject() As _IVelrerenProject

    ''' <summary>
    ''' NewProject, NewBatch and OpenProject all hand back interface types rather than classes, so
    ''' callers only ever bind to these dual interfaces.
    ''' </summary>
    <Description("Returns a Project with empty Files, zeroed Settings and manual Matching.")>
    Function NewProject() As _IVelrerenProject

    <Description("Returns a new empty Batch.")>
    Function NewBatch() As _IVelrerenBatch

    <Description("Returns a Project loaded from specified xml file.")>
    Function OpenProject(ByVal FileName As String) As _IVelrerenProject

    ''' <summary>
    ''' Save is optional and defaults to False, so VBA callers can omit it. The Boolean return is
    ''' the only result exposed to the caller.
    ''' </summary>
    <Description("Runs/Executes a Batch.")>
    Function RunBatch(ByVal batch As _IVelrerenBatch, Optional Save As Boolean = False) As Boolean

    <Description("Runs the first file in a batch and shows the UI.")>
    Function RunAndShow(ByVal batch As _IVelrerenBatch) As Boolean

    <Description("Shows UI/Excel in the foreground.")>
    Sub ShowInForeground()

    ''' <summary>
    ''' TrackAndTrace is the only member of this interface without a Description, so it carries no
    ''' help text for COM browsers.
    ''' </summary>
    Sub TrackAndTrace(src As String, msg As String)

End Interface

''' <summary>
''' A batch holds a folder, the paths of its source, target, xml, report and log files, and the
''' matching, report and highlight choices. It raises the events declared in _IVelrerenBatchEvents
''' through its On* methods.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid(Sf.iBatch)>
<Description("Interface for the Batch")>
Public Interface _IVelrerenBatch

    Property Dir As String

    ''' <summary>
    ''' The optional Absolute argument turns this into an indexed property. Both the getter and the
    ''' setter receive the flag, so a COM setter call also passes it, or gets False by default.
    ''' </summary>
    Property Src(Optional Absolute As Boolean = False) As String

    Property Tgt(Optional Absolute As Boolean = False) As String

    Property Xml(Optional Absolute As Boolean = False) As String

    Property Rep(Optional Absolute As Boolean = False) As String

    Property Log(Optional Absolute As Boolean = False) As String

    Property Match() As MatchType

    Property Report() As ReportType

    Property Highlight() As HighlightType

    ''' <summary>
    ''' TemplateProject is read-only. TemplateXML returns the xml string of this same project.
    ''' </summary>
    ReadOnly Property TemplateProject() As _IVelrerenProject


    ''' <summary>
    ''' This is set while ProjectComplete is raised, which comes before the project is closed.
    ''' </summary>
    <Description("Returns the current project when ProjectComplete event is raised.")>
    Property CurrentProject() As _IVelrerenProject

    ''' <summary>
    ''' The default of -1 picks the list of matched files. Per the Description, any other SideID
    ''' switches to the missed files.
    ''' </summary>
    <Description("Returns a list of 'matched' files based on src, tgt or xml specified. If id<>-1 then 'missed' files are listed")>
    Function GetFiles(Optional ByVal id As SideID = -1) As String()

    <Description("Returns the xml string of the TemplateProject.")>
    Function TemplateXML() As String

    ''' <summary>
    ''' OnProgress, OnFeedback and OnProjectComplete are the raisers for the Progress, Feedback and
    ''' ProjectComplete sink members of _IVelrerenBatchEvents.
    ''' </summary>
    <Description("Raises a Progress Event.")>
    Sub OnProgress(ByVal perc As Double)

    <Description("Raises a Feedback Event.")>
    Sub OnFeedback(ByVal type As Interop.FeedbackType, ByVal text As String)

    ''' <summary>
    ''' The ProjectComplete sink has no parameters, so the project passed here reaches handlers only
    ''' through CurrentProject.
    ''' </summary>
    <Description("Raises a ProjectComplete Event.")>
    Sub OnProjectComplete(ByVal proj As _IVelrerenProject)

    <Description("Returns true if the batch contains enough data to pass a validation process.")>
    Function IsValid() As Boolean

    <Description("Saves batch.xml in _dir folder.")>
    Sub Save()

    ''' <summary>
    ''' This is hidden from COM, so only .NET code can read or set the flag.
    ''' </summary>
    <ComVisible(False)>
    Property IsCancelled As Boolean

End Interface

''' <summary>
''' Event sinks are IDispatch-only and are called by DispId. The DispId values must stay fixed even
''' if members are reordered.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
<Guid(Sf.iBatchEvents)>
<Description("Batch Events")>
Public Interface _IVelrerenBatchEvents

    ''' <summary>
    ''' perc is passed as a Double, which a COM sink receives as a Double as well.
    ''' </summary>
    <DispId(1)>
    <Description("Raised during project execution.")>
    Sub Progress(ByVal perc As Double)

    <DispId(2)>
    <Description("Raised for info,warnings and errors.")>
    Sub Feedback(ByVal fb As Interop.FeedbackType, ByVal text As String)

    ''' <summary>
    ''' Because this event carries no arguments, handlers read Batch.CurrentProject to get the
    ''' finished project.
    ''' </summary>
    <DispId(3)>
    <Description("Raised when Project is ready, before being closed.")>
    Sub ProjectComplete()

End Interface

''' <summary>
''' Files exposes two workbooks, one per SideID, loaded together and saved side by side.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid(Sf.iFiles)>
<Description("The files to compare")>
Public Interface _IVelrerenFiles

    ReadOnly Property IsValid As Boolean

    ReadOnly Property Workbook(ByVal id As SideID) As Excel.Workbook

    ''' <summary>
    ''' Both file names are required, and NoArrange defaults to False.
    ''' </summary>
    Sub Load(ByVal File0 As String, ByVal File1 As String, Optional NoArrange As Boolean = False)

    ''' <summary>
    ''' Save0 and Save1 choose each side separately. A path left as Nothing is passed on to the
    ''' implementation as Nothing.
    ''' </summary>
    Sub Save(ByVal Save0 As Boolean, ByVal Save1 As Boolean, Optional ByVal Path0 As String = Nothing, Optional ByVal Path1 As String = Nothing)

End Interface

<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid(Sf.iPair)>
<Description("A pair of sheets to compare")>
Public Interface _IVelrerenPair

    ''' <summary>
    ''' RangeAddr is the writable text address, while Range returns the Excel.Range object for the
    ''' same side and is read-only.
    ''' </summary>
    Property RangeAddr(ByVal id As SideID) As String

    ''' <summary>
    ''' DBRow, DBKeys and DBOptions are the same values that AddPair accepts as optional arguments,
    ''' with -1 or Nothing as their defaults.
    ''' </summary>
    Property DBRow As Integer

    Property DBKeys As String

    Property DBOptions As DBOptionFlag

    Property WSOptions As WSOptionFlag

    ReadOnly Property Sheet(ByVal id As SideID) As Excel.Worksheet

    ReadOnly Property Range(ByVal id As SideID) As Excel.Range

    ReadOnly Property Results() As _IVelrerenResults

    ReadOnly Property IsValid() As Boolean

    Sub Activate()

End Interface

<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid(Sf.iPairs)>
<Description("The pairs to compare")>
Public Interface _IVelrerenPairs

    ''' <summary>
    ''' DispId -4 is DISPID_NEWENUM. VBA and other COM clients find the enumerator for For Each
    ''' through this id.
    ''' </summary>
    <Description("Internal helper to iterate thru for/each item in the collection")>
    <DispId(-4)>
    Function GetEnumerator() As System.Collections.IEnumerator

    ReadOnly Property Count As Integer

    ''' <summary>
    ''' Per AddMatched's Description, MatchInclude and MatchType are the inputs it uses, so set them
    ''' before calling AddMatched.
    ''' </summary>
    Property MatchInclude() As MatchIncludeFlag

    Property MatchType() As MatchType

    Property PasswordList() As String

    ReadOnly Property IsValid() As Boolean


    <Description("Add matched pairs using MatchType and MatchInclude properties")>
    Sub AddMatched()

    ''' <summary>
    ''' The -1 default for WSOptions has every bit set. It therefore differs from any combination of
    ''' the defined flags, whose highest value is 3.
    ''' </summary>
    <Description("Add a pair 'manually'.")>
    Function AddPair(ByVal Sheet0 As String, ByVal Sheet1 As String, Optional ByVal Range0 As String = Nothing, Optional ByVal Range1 As String = Nothing, Optional ByVal WSOptions As WSOptionFlag = -1, Optional ByVal DBKeys As String = Nothing, Optional ByVal DBRow As Integer = -1, Optional ByVal DBOptions As DBOptionFlag = -1) As _IVelrerenPair

    ''' <summary>
    ''' Remove takes a position, not a sheet name. Clear empties the whole collection.
    ''' </summary>
    Sub Remove(ByVal index As Integer)

    <Description("Clears the pairs collection")>
    Sub Clear()

End Interface

''' <summary>
''' A project ties together its Files, Pairs, Settings and Results. Execute runs the comparison, and
''' Close and Save end or persist it.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid(Sf.iProject)>
<Description("Interface definition for the Project")>
Public Interface _IVelrerenProject

    ReadOnly Property Files() As _IVelrerenFiles

    ReadOnly Property Pairs() As _IVelrerenPairs

    ReadOnly Property Settings() As _IVelrerenSettings

    ReadOnly Property Results() As _IVelrerenResults

    ReadOnly Property ReportWorkbook() As Excel.Workbook

    ReadOnly Property IsDisposed() As Boolean

    ReadOnly Property IsValid() As Boolean

    Sub Execute()

    ''' <summary>
    ''' CloseFiles must be given. DisplayUndo defaults to False.
    ''' </summary>
    Sub Close(ByVal CloseFiles As Boolean, Optional ByVal DisplayUndo As Boolean = False)

    Sub Save(ByVal FileName As String)

End Interface

''' <summary>
''' The same rule applies here: sinks bind by DispId, so Progress must keep DispId 1.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
<Guid(Sf.iProjectEvents)>
<Description("Project Events")>
Public Interface _IVelrerenProjectEvents

    ''' <summary>
    ''' This is the only member of the project event sink, so a project reports progress but has no
    ''' Feedback or ProjectComplete event of its own.
    ''' </summary>
    <DispId(1)>
    Sub Progress(ByVal perc As Double)

End Interface

<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid(Sf.iResults)>
<Description("Results for compared project or pair")>
Public Interface _IVelrerenResults

    ''' <summary>
    ''' The Description limits MissingSheets to a project whose MatchType is All.
    ''' </summary>
    <Description("The number of missing (unmatched) Sheets. (Only for Project with MatchType:All)")>
    Function MissingSheets(ByVal id As SideID) As Integer

    <Description("The number of missing (unmatched) Columns.")>
    Function MissingCols(ByVal id As SideID) As Integer

    <Description("The number of missing (unmatched) Rows.")>
    Function MissingRows(ByVal id As SideID) As Integer

    <Description("The number of duplicate DB Records.")>
    Function DuplicateRecords(ByVal id As SideID) As Integer

    <Description("The number of duplicate DB Keys.")>
    Function DuplicateKeys(ByVal id As SideID) As Integer

    <Description("The number of cells with different Contents. (Entered values or formulas)")>
    Function DifferentContents() As Integer

    <Description("The number of cells with different Values. (Equal formulas)")>
    Function DifferentValues() As Integer

    <Description("The number of cells with different Formats.")>
    Function DifferentFormats() As Integer

    <Description("The number of cells with different Comments.")>
    Function DifferentComments() As Integer

    <Description("The number of Names with different Names.")>
    Function DifferentNames() As Integer

    ''' <summary>
    ''' Sum has no arguments. SumByType narrows the count to one ResultType and optionally to one
    ''' side.
    ''' </summary>
    <Description("The number of all differences found.")>
    Function Sum() As Integer

    ''' <summary>
    ''' The return is declared As Object so that COM callers receive a Variant.
    ''' </summary>
    <Description("The number of differences found for the specified type.")>
    Function SumByType(ByVal Type As ResultType, Optional ByVal id As SideID = -1) As Object

    <Description("A formatted string with the differences for the pair or project.")>
    Function SumText() As String

    <Description("Returns a formatted text for the specified type.")>
    Function SumTextByType(ByVal Type As ResultType) As String

    ''' <summary>
    ''' Declared As Object, ArrayCounts reaches COM callers as a Variant, which is the usual way to
    ''' hand VBA an array.
    ''' </summary>
    <Description("Returns an array with the number of results.")>
    Function ArrayCounts() As Object

    ''' <summary>
    ''' Type defaults to 0, and that value is passed through as a ResultType.
    ''' </summary>
    <Description("Returns an array with the all the details found. Warning: this can be very large.")>
    Function ArrayDetails(Optional ByVal Type As ResultType = 0) As Object

    ''' <summary>
    ''' Indent is a Short, which matches the 16-bit Integer type of VBA.
    ''' </summary>
    <Description("Returns a string with the results.")>
    Function StringCounts(Optional TabDelimited As Boolean = False, Optional Indent As Short = 0) As String

End Interface

''' <summary>
''' Settings holds the flag sets for contents, formats, filters and outline, plus the filter
''' equivalents, the filter tolerance, and the highlight and report types.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid(Sf.iSettings)>
<Description("The settings to use")>
Public Interface _IVelrerenSettings

    Property Contents() As ContentFlag

    Property Formats() As FormatFlag

    Property Filters() As FilterFlag

    Property FilterEquivalents() As String

    ''' <summary>
    ''' FilterTolerance is a Double, so callers can pass fractional tolerances.
    ''' </summary>
    Property FilterTolerance() As Double

    ''' <summary>
    ''' Highlight and Report appear here and on the batch with the same enum types.
    ''' </summary>
    Property Highlight() As HighlightType

    Property Report() As ReportType

    Property Outline() As OutlineFlag

    ''' <summary>
    ''' Clear takes no arguments and returns nothing.
    ''' </summary>
    Sub Clear()

End Interface
