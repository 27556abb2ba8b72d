Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Sf = Dorveren.Interop.guids

''' <summary>
''' Defines or specifies which side to compare.
''' </summary>
<ComVisible(True), Guid(Sf.eSideID)>
Public Enum SideID
    ''' <summary>
    ''' src and tgt stay 0 and 1. Elsewhere -1 is passed as the side: GetFiles lists matched files
    ''' for -1 and a side's missed files for src or tgt.
    ''' </summary>
    src = 0
    tgt = 1
    ''' <summary>
    ''' This only hides lnk from IntelliSense and property grids. Callers can still pass 2.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced), Browsable(False)> lnk = 2
    ''' <summary>
    ''' none is the -1 that stands for no particular side; both names the two sides at once.
    ''' </summary>
    none = -1
    both = 3
End Enum

''' <summary>
''' Defines or specifies the result scope.
''' </summary>
<Flags>
<ComVisible(False)>
Friend Enum ResultScope
    ''' <summary>
    ''' Bits &amp;H100 to &amp;H800 give the scope and the low byte gives the type within it. That
    ''' is why type values repeat across scopes, e.g. t_recs and t_cont are both 1.
    ''' </summary>
    s_tabs = &H100
    s_cols = &H200
    s_rows = &H400
    s_cell = &H800

    t_recs = 1
    t_dups = 2
    t_miss = 4

    t_cont = 1
    t_vals = 2
    t_fmts = 4
    t_cmts = 8
    t_name = 16


    ''' <summary>
    ''' Each combined code is scope Or type, e.g. rowMiss = &amp;H400 Or &amp;H4 = &amp;H404.
    ''' wksMiss has no type bits and equals s_tabs. ResultType repeats these values, so change both
    ''' enums together.
    ''' </summary>
    wksMiss = &H100
    colMiss = &H4 Or s_cols
    rowRecs = &H1 Or s_rows
    rowDups = &H2 Or s_rows
    rowMiss = &H4 Or s_rows
    celCont = &H1 Or s_cell
    celVals = &H2 Or s_cell
    celFmts = &H4 Or s_cell
    celCmts = &H8 Or s_cell
    celName = &H10 Or s_cell

End Enum


''' <summary>
''' Defines or specifies the result type.
''' </summary>
<Guid(Sf.eResultType), TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum ResultType
    ' tabs
    <XmlEnum("wks")> MissingWks = &H100

    ' cols
    <XmlEnum("col")> MissingCol = &H4 Or ResultScope.s_cols

    ' rows
    <XmlEnum("dup")> DuplicateRec = &H1 Or ResultScope.s_rows
    ''' <summary>
    ''' DuplicateRec (&amp;H401) matches rowRecs and DuplicateKey (&amp;H402) matches rowDups. The
    ''' XmlEnum strings are what serialized XML holds: a member can be renamed, but changing its
    ''' string stops existing files from deserializing.
    ''' </summary>
    <XmlEnum("key")> DuplicateKey = &H2 Or ResultScope.s_rows
    <XmlEnum("row")> MissingRow = &H4 Or ResultScope.s_rows

    ' cells
    <XmlEnum("cel")> DifferentContent = &H1 Or ResultScope.s_cell
    <XmlEnum("val")> DifferentValue = &H2 Or ResultScope.s_cell
    <XmlEnum("fmt")> DifferentFormat = &H4 Or ResultScope.s_cell
    <XmlEnum("cmt")> DifferentComment = &H8 Or ResultScope.s_cell
    <XmlEnum("nam")> DifferentName = &H10 Or ResultScope.s_cell

    ''' <summary>
    ''' NotSet (0) asks Results(type) for every type. IsContents is the cell scope bit, set in
    ''' every cell difference (ResultCounts shows those without a src|tgt split).
    ''' </summary>
    NotSet = 0
    IsContents = ResultScope.s_cell
    ''' <summary>
    ''' Object, like NotSet, asks Results(type) for every type. Object_Row and Object_Value are the
    ''' whole-record and field-value kinds whose data types the XML report writes.
    ''' </summary>
    <XmlEnum("obj")> [Object] = &H1000
    <XmlEnum("obr")> Object_Row = &H1000 Or ResultScope.s_rows
    <XmlEnum("obv")> Object_Value = &H1000 Or ResultScope.celVals

End Enum


''' <summary>
''' Defines or specifies the result status.
''' </summary>
<Flags>
<ComVisible(False)>
Public Enum ResultStatus
    ''' <summary>
    ''' These are independent bits, so one result can carry several, e.g. UpdatedTgt Or Highlighted
    ''' = 6.
    ''' </summary>
    UpdatedSrc = 1
    UpdatedTgt = 2
    Highlighted = 4
    Outlined = 8
    UpdateErrorSrc = 16
    UpdateErrorTgt = 32
End Enum


''' <summary>
''' Defines or specifies the action to take by the Add-in following project completion.
''' </summary>
<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum UndoResponse
    <XmlEnum("0")> Ask = 0
    <XmlEnum("1")> No = 1
    <XmlEnum("2")> Yes = 2
End Enum


''' <summary>
''' Defines or specifies the group of a Workbook found on the List of Files (UI control).
''' </summary>
<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum WorkbookListGroup
    OpenExcel = 0
    RecentVelreren = 1
    RecentExcel = 2
End Enum


''' <summary>
''' Defines or specifies the level of details/options shown on the Results dialog.
''' </summary>
<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum ResultsViewDetails
    Inline = 0
    Popup = 1
End Enum


''' <summary>
''' Defines or specifies the level of user interaction when executing a Batch.
''' </summary>
<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum UpdateOptions
    <XmlEnum("0")> Basic = 0
    <XmlEnum("1")> Medium = 1
    <XmlEnum("2")> Full = 2
End Enum


''' <summary>
''' Defines or specifies the type of report when executing a Batch.
''' </summary>
<Guid(Sf.eReportType)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum ReportType
    <XmlEnum("0")> None = 0
    <XmlEnum("1")> Standard = 1
    <XmlEnum("2")> Hyperlinks = 2
    <XmlEnum("3")> XmlWorkbook = 3
    <XmlEnum("4")> XmlOnly = 4
End Enum


''' <summary>
''' Defines or specifies the view of the Results
''' </summary>
<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum ResultsViewGrouping
    ''' <summary>
    ''' There are no explicit values, so these are 0 to 3 in declaration order. Reordering changes
    ''' their numbers.
    ''' </summary>
    SortByRow
    SortByCol
    GroupByRow
    GroupByCol
End Enum


''' <summary>
''' Defines or specifies possible grouping/sorting options for pair matching criteria.
''' </summary>
<Flags>
<Guid(Sf.eWSOptionFlag)>
<TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum WSOptionFlag
    ''' <summary>
    ''' Both flags may be set together, giving 3.
    ''' </summary>
    <XmlEnum("1")> Cols1on1 = 1
    <XmlEnum("2")> Rows1on1 = 2
End Enum

<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
Public Enum XLVBError
    ''' <summary>
    ''' Excel hands cell errors to COM as these codes. The low 16 bits are the xlCVError number,
    ''' e.g. &amp;H07D0 = 2000 for #NULL!. With the top bit set, each value is a negative Integer.
    ''' </summary>
    errNull = &H800A07D0
    errDiv0 = &H800A07D7
    errValue = &H800A07DF
    errRef = &H800A07E7
    errName = &H800A07ED
    errNum = &H800A07F4
    errNA = &H800A07FA
    errSpill = &H800A07FD
    errCalc = &H800A0802
End Enum

Namespace Differencing

Friend Enum Majors
    Noop = 0
    Operand = 1
    [Function] = 2
    Subexpression = 3
    Argument = 4
    OperatorPrefix = 5
    OperatorInfix = 6
    OperatorPostfix = 7
    Whitespace = 8
    Unknown = 9
End Enum

Friend Enum Minors
    [Default] = 0

    Start = 1
    [End] = 2

    Text = 3
    Number = 4
    Logical = 5
    [Error] = 6

    RangeError = 7
    Range = 8
    Math = 9
    Concatenation = 10
    Intersection = 11
    Union = 12
End Enum

End Namespace
