Imports ToExtAttributes = System.Collections.Generic.Dictionary(Of System.Guid, System.Xml.XmlNode)
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports ProjectProperty = System.Linq.Expressions.Expression(Of System.Func(Of Object))
Imports System.Runtime.InteropServices
''' <summary>
''' Hiding the module from COM does not limit the Friend constants below, which any code in this
''' assembly can use; because each is built only from other constants, each is itself a constant
''' expression and can appear where one is required, such as an attribute argument.
''' </summary>
<ComVisible(False)> _
Module guids
    ''' <summary>
    ''' Each id is a prefix, three hex digits and POST, which gives the standard 8-4-4-4-12 form.
    ''' For example, prefixI &amp; "100" &amp; POST gives "C0010011-1100-11e2-a2b2-c485081a6f2a".
    ''' </summary>
    Private Const prefixC As String = "C0010011-C"
    Private Const prefixE As String = "C0010011-E"
    Private Const prefixI As String = "C0010011-1"
    Private Const prefixS As String = "C0010011-5"
    ''' <summary>
    ''' POST begins with a hyphen. The ten-character prefix holds the first group and the first
    ''' digit of the second group, and the three-digit suffix completes that second group before
    ''' POST supplies the last three groups.
    ''' </summary>
    Private Const POST As String = "-11e2-a2b2-c485081a6f2a"

    'Linked node extensions
    Friend Const eSideID As String = prefixE & "000" & POST
    Friend Const eOpenOnStart As String = prefixE & "010" & POST
    ''' <summary>
    ''' The suffix may use hex letters, as "b00" does, and still parse as a Guid.
    ''' </summary>
    Friend Const eBatchFeedback As String = prefixE & "b00" & POST

    ''' <summary>
    ''' These three flags step the middle suffix digit (210, 220, 230), while 281 to 283 below step
    ''' the last digit.
    ''' </summary>
    Friend Const eContentFlag As String = prefixE & "210" & POST
    Friend Const eFormatsFlag As String = prefixE & "220" & POST
    Friend Const eFiltersFlag As String = prefixE & "230" & POST

    Friend Const eHighlightType As String = prefixE & "281" & POST
    Friend Const eReportType As String = prefixE & "282" & POST
    Friend Const eOutlineFlag As String = prefixE & "283" & POST

    Friend Const eMatchType As String = prefixE & "400" & POST
    Friend Const eMatchIncludeFlag As String = prefixE & "410" & POST
    ''' <summary>
    ''' The suffix "800" also appears in iResults and cResults, and "b00" in iBatch and cBatch, but
    ''' the three ids stay distinct because the character after the first hyphen differs: E, 1 or C.
    ''' </summary>
    Friend Const eResultType As String = prefixE & "800" & POST
    Friend Const eWSOptionFlag As String = prefixE & "510" & POST
    Friend Const eDBOptionFlag As String = prefixE & "520" & POST

    'Interfaces
    Friend Const iApplication As String = prefixI & "000" & POST
    ''' <summary>
    ''' Each interface id has a class id below with the same suffix, so the two differ only in that
    ''' prefix character.
    ''' </summary>
    Friend Const iProject As String = prefixI & "100" & POST
    Friend Const iSettings As String = prefixI & "200" & POST
    Friend Const iFiles As String = prefixI & "300" & POST
    Friend Const iPairs As String = prefixI & "400" & POST
    Friend Const iPair As String = prefixI & "500" & POST
    Friend Const iResults As String = prefixI & "800" & POST
    Friend Const iBatch As String = prefixI & "b00" & POST

    ''' <summary>
    ''' The three events ids take an "e" in place of the last suffix digit of their owner's id.
    ''' </summary>
    Friend Const iProjectEvents As String = prefixI & "10e" & POST
    Friend Const iPairEvents As String = prefixI & "15e" & POST
    Friend Const iBatchEvents As String = prefixI & "b0e" & POST

    'Classes
    Friend Const cApplication As String = prefixC & "000" & POST
    ''' <summary>
    ''' For example, prefixC &amp; "100" &amp; POST gives "C0010011-C100-11e2-a2b2-c485081a6f2a",
    ''' which matches iProject except for the C in place of the 1.
    ''' </summary>
    Friend Const cProject As String = prefixC & "100" & POST
    Friend Const cSettings As String = prefixC & "200" & POST
    Friend Const cFiles As String = prefixC & "300" & POST
    Friend Const cPairs As String = prefixC & "400" & POST
    Friend Const cPair As String = prefixC & "500" & POST
    Friend Const cResults As String = prefixC & "800" & POST
    Friend Const cBatch As String = prefixC & "b00" & POST
    'Interface descriptions
    Friend Const dApplication As String = "The Application is the root object. Use Excel.Application.ComAddins.Item(""Dorveren.Addin"").Object to retrieve an instance." & _
    vbCrLf & "    Requires a Developer License."
    ''' <summary>
    ''' Each child description adds vbCrLf and four spaces, so the parent appears on an indented
    ''' second line.
    ''' </summary>
    Friend Const dProject As String = "The Project contains Settings, Files, Pairs and Results." & vbCrLf & "    Child of Application."
    Friend Const dSettings As String = "The Settings specify what to compare and how to show the results." & vbCrLf & "    Child of Project."
    Friend Const dFiles As String = "The Files contains the workbooks to be compared." & vbCrLf & "    Child of Project."
    Friend Const dPairs As String = "The Pairs contains a list of Pair objects." & vbCrLf & "    Child of Project."
    Friend Const dPair As String = "The Pair specifies a pair of worksheets." & vbCrLf & "    Child of Pairs."
    ''' <summary>
    ''' Results is the only description that names two parents, Project and each Pair.
    ''' </summary>
    Friend Const dResults As String = "The Results contains the differences found." & vbCrLf & "    Child of Project and each Pair."
    'Class description
    Friend Const dBatch As String = "The Batch is used to compare multiple files based on a single template project. It is the base of the CommandLine Utility (velreren.exe)."
End Module
