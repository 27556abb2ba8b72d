' Builds fixed COM GUID strings by joining a kind prefix, a three-character code and one shared
' suffix, and holds the description texts for the public objects. FeedbackType takes its GUID from
' this module. Every value is a Const, because attribute arguments such as Guid(...) must be
' constant expressions.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Interop

''' <summary>
''' These attributes hide the module from COM and from editor browsing; it exists only so the
''' constants can be used in attributes.
''' </summary>
<ComVisible(False)>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Module guids

#Region "Prefixes"
    ''' <summary>
    ''' The prefix's last character starts the second GUID group, so an enum, an interface and a
    ''' class can share a code and still get distinct GUIDs. For example, iProject and cProject both
    ''' use "100".
    ''' </summary>
    Private Const prefixC = "C0010011-C"                                     '   classes
    Private Const prefixE = "C0010011-E"                                     '   enums
    Private Const prefixI = "C0010011-1"                                     '   interfaces
    Private Const prefixS = "C0010011-5"                                     '   settings
    ''' <summary>
    ''' POST supplies the last three groups shared by every GUID here.
    ''' </summary>
    Private Const POST = "-11e2-a2b2-c485081a6f2a"
#End Region

#Region "Enums"
    ''' <summary>
    ''' For example, prefixE &amp; "000" &amp; POST gives "C0010011-E000-11e2-a2b2-c485081a6f2a", a
    ''' 36-character GUID in 8-4-4-4-12 form.
    ''' </summary>
    Friend Const eSideID = prefixE & "000" & POST
    Friend Const eOpenOnStart = prefixE & "010" & POST
    Friend Const eBatchFeedback = prefixE & "b00" & POST
    Friend Const eContentFlag = prefixE & "210" & POST
    Friend Const eFormatsFlag = prefixE & "220" & POST
    Friend Const eFiltersFlag = prefixE & "230" & POST
    Friend Const eHighlightFlag = prefixE & "280" & POST
    Friend Const eHighlightType = prefixE & "281" & POST
    Friend Const eReportType = prefixE & "282" & POST
    Friend Const eOutlineFlag = prefixE & "283" & POST
    Friend Const eMatchType = prefixE & "400" & POST
    Friend Const eMatchIncludeFlag = prefixE & "410" & POST
    Friend Const eResultType = prefixE & "800" & POST
    Friend Const eWSOptionFlag = prefixE & "510" & POST
    Friend Const eDBOptionFlag = prefixE & "520" & POST
#End Region

#Region "Public Interfaces"
    Friend Const iApplication = prefixI & "000" & POST
    Friend Const iProject = prefixI & "100" & POST
    Friend Const iSettings = prefixI & "200" & POST
    Friend Const iFiles = prefixI & "300" & POST
    Friend Const iPairs = prefixI & "400" & POST
    Friend Const iPair = prefixI & "500" & POST
    Friend Const iResults = prefixI & "800" & POST
    Friend Const iBatch = prefixI & "b00" & POST
    ''' <summary>
    ''' Each event interface takes its parent interface's first two code characters followed by "e",
    ''' such as "10e" beside iProject's "100".
    ''' </summary>
    Friend Const iProjectEvents = prefixI & "10e" & POST
    Friend Const iPairEvents = prefixI & "50e" & POST
    Friend Const iBatchEvents = prefixI & "b0e" & POST
#End Region

#Region "Classids"
    ''' <summary>
    ''' Class ids reuse the interface codes under prefixC, so each class pairs with the interface of
    ''' the same code.
    ''' </summary>
    Friend Const cApplication = prefixC & "000" & POST
    Friend Const cProject = prefixC & "100" & POST
    Friend Const cSettings = prefixC & "200" & POST
    Friend Const cFiles = prefixC & "300" & POST
    Friend Const cPairs = prefixC & "400" & POST
    Friend Const cPair = prefixC & "500" & POST
    Friend Const cResults = prefixC & "800" & POST
    Friend Const cBatch = prefixC & "b00" & POST
#End Region

#Region "Descriptions"
    ''' <summary>
    ''' vbCrLf splits each text into two lines, and the doubled quotes produce literal quote
    ''' characters.
    ''' </summary>
    Friend Const dApplication = "The Application is the root object. Use Excel.Application.ComAddins.Item(""Dorveren.Addin"").Object to retrieve an instance." & vbCrLf & "    Requires a Developer License."
    Friend Const dProject = "The Project contains Settings, Files, Pairs and Results." & vbCrLf & "    Child of Application."
    Friend Const dSettings = "The Settings specify what to compare and how to show the results." & vbCrLf & "    Child of Project."
    Friend Const dFiles = "The Files contains the workbooks to be compared." & vbCrLf & "    Child of Project."
    Friend Const dPairs = "The Pairs contains a list of Pair objects." & vbCrLf & "    Child of Project."
    Friend Const dPair = "The Pair specifies a pair of worksheets." & vbCrLf & "    Child of Pairs."
    Friend Const dResults = "The Results contains the differences found." & vbCrLf & "    Child of Project and each Pair."
    Friend Const dBatch = "The Batch is used to compare multiple files based on a single template project. It is the base of the CommandLine Utility (velreren.exe)."
#End Region

End Module

''' <summary>
''' Defines or specifies the accepted banner message type.
''' </summary>
''' <remarks></remarks>
<Guid(guids.eBatchFeedback)>
Public Enum FeedbackType
    ''' <summary>
    ''' The explicit values fix what COM clients see, 0 through 3, even if the members are
    ''' reordered.
    ''' </summary>
    info = 0
    details = 1
    warning = 2
    [error] = 3
End Enum

End Namespace
