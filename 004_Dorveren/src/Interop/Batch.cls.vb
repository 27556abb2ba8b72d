' Holds the settings of a batch comparison run and exposes them to COM and .NET callers: a working
' folder, source and target file masks, an optional template XML, report and log locations, and
' match, report and highlight options kept on a template Project. Every path setter passes its
' value through a Validate routine that resolves it against the working folder, checks that it
' exists and stores it relative to that folder, while getters rebuild full paths through FullPath
' when asked. Setting Xml, or Dir while an XML is set, reloads the template from disk and replaces
' the Project that Match, Report and Highlight read and write, so those options should be set
' after the XML. IsValid checks the setup and GetFilePairs turns the two masks into tab-delimited
' source/target pairs. Progress and feedback go out through events, and OnProgress aborts the run
' by exception once IsCancelled is set.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports Dorveren.Interop


Namespace Interop
<ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(_IVelrerenBatch)), ComSourceInterfaces(GetType(_IVelrerenBatchEvents))>
<Guid("C0010011-Cb00-11e2-a2b2-c485081a6f2a")>
<System.ComponentModel.Description("The Batch is used to compare multiple files based on a single template project. It is the base of the CommandLine Utility (velreren.exe).")>
<XmlRoot("Batch")>
Public Class Batch
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject
    Implements _IVelrerenBatch
    ''' <summary>
    ''' Console layout used by ToString: three spaces, the name left-aligned in an 8-character
    ''' column, a tab, then the value, as in "   dir     &lt;tab&gt;C:\work\"; fmtLine adds the line
    ''' break.
    ''' </summary>
    Private Const fmtBase As String = "   {0,-8}" & vbTab & "{1}"
    Private Const fmtLine = fmtBase & vbCrLf


#Region "declarations"
    ''' <summary>
    ''' Template project that holds the match, report and highlight settings; InitBase and LoadBase
    ''' replace it as a whole, so keep no reference to an old instance.
    ''' </summary>
    Friend base As Dorveren.Project
    ''' <summary>
    ''' tab delimited.
    ''' </summary>
    ''' <remarks>Files used to load XML</remarks>
    Private baseFiles As String 'tab delimited
    ''' <summary>
    ''' Stored as a full path with a trailing separator; every other path field is kept relative to
    ''' it when it lies beneath it.
    ''' </summary>
    Private _dir As String = Nothing

    Private _src As String = Nothing
    Private _tgt As String = Nothing
    Private _log As String = Nothing
    Private _rep As String = Nothing
    Private _xml As String = Nothing

#End Region
#Region "Event Wrappers"
    'C# doesn't support custom event wrappers at all -- and I don't see  value in writing it in a language that doesn't support all the options for a requirement that I don't currently have.
    'I prefer native event declarations, if possible.

    'Default Event wrapper to implement events as defined in the Interface (IDL)
    <ComVisible(False)>
    Public Delegate Sub FeedbackEventHandler(type As FeedbackType, text As String)
    <ComVisible(False)>
    Public Delegate Sub ProgressEventHandler(perc As Double)
    <ComVisible(False)>
    Public Delegate Sub ProjectCompleteEventHandler()
    <ComVisible(False)>
    Public Delegate Sub ProjectCompleteEventHandlerNET(proj As _IVelrerenProject)

    Public Event Progress As ProgressEventHandler
    Public Event Feedback As FeedbackEventHandler
    Public Event ProjectComplete As ProjectCompleteEventHandler
    ''' <summary>
    ''' IDL Compiler rejects EventArgg arguments - possibly (probably) due to event inheritance.
    ''' </summary>
    ''' <param name="proj"></param>
    ''' <remarks>Used only in .Net language assemblies</remarks>
    Public Event ProjectCompleteNET As ProjectCompleteEventHandlerNET
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend Sub OnProgress(done As Double) Implements _IVelrerenBatch.OnProgress
        ' Cancellation is checked here, so a run that reports progress stops at its next progress
        ' call by unwinding with OperationCanceledException instead of raising the event.
        If IsCancelled Then
            Throw New OperationCanceledException
        End If
        RaiseEvent Progress(done)
    End Sub
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend Sub OnFeedback(type As FeedbackType, text As String) Implements _IVelrerenBatch.OnFeedback
        RaiseEvent Feedback(type, text)
    End Sub
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend Sub OnProjectComplete(proj As _IVelrerenProject) Implements _IVelrerenBatch.OnProjectComplete
        RaiseEvent ProjectComplete()  'necessary for COM interop
        RaiseEvent ProjectCompleteNET(proj)  'NET compatibility - IDL Compiler rejects the eventargs argument.
    End Sub
#End Region
#Region "Properties"


    Public Property Dir As String Implements _IVelrerenBatch.Dir
        Get
            Return _dir
        End Get
        Set(value As String)
            ' Clearing _dir first means RelativePath inside ValidateFolder has no root to strip,
            ' so the folder is stored as a full path with a trailing separator. A rooted value
            ' never reads _dir, and a relative one resolves against the current directory.
            _dir = Nothing
            ' ValidateFolder throws DirectoryNotFoundException for a missing folder, leaving _dir
            ' as Nothing; a blank value comes back empty and is replaced by the current directory
            ' below.
            ValidateFolder(value)
            If String.IsNullOrWhiteSpace(value) Then
                value = My.Computer.FileSystem.CurrentDirectory
            End If
            _dir = value 'this might not be absolute - might be relative to CurrentDirectory
            ' Relative XML paths resolve against _dir, so a new folder can point at a different
            ' file and the template must be read again.
            If Not String.IsNullOrEmpty(_xml) Then
                LoadBase()
                OnFeedback(FeedbackType.warning, "XML Reread, settings may have changed")
            End If
        End Set
    End Property

    Public Property Xml(Optional Absolute As Boolean = False) As String Implements _IVelrerenBatch.Xml
        Get
            If Absolute Then
                Return FullPath(_xml)
            Else
                Return If(_xml Is Nothing, "", _xml)
            End If
        End Get
        Set(value As String)
            ' Only a change from an existing XML is reported; the first assignment loads silently.
            If Not String.IsNullOrEmpty(_xml) Then
                OnFeedback(FeedbackType.warning, "XML Reread, settings may have changed")
            End If
            ' If ValidateFile throws, _xml stays cleared while base keeps the previously loaded
            ' template.
            _xml = Nothing
            ValidateFile(value)
            _xml = value
            ' An empty value also lands here: ValidateFile turns it into "", Xml(True) then yields
            ' the bare folder, File.Exists rejects it and LoadBase resets the template through
            ' InitBase.
            LoadBase()
        End Set
    End Property
    ''' <summary>
    ''' Source filemask
    ''' </summary>
    ''' <param name="Absolute"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Src(Optional Absolute As Boolean = False) As String Implements _IVelrerenBatch.Src
        Get
            Dim s As String
            ' With no mask set, the first file named in the template XML serves as the source.
            If _src Is Nothing AndAlso _tgt Is Nothing AndAlso baseFiles IsNot Nothing Then
                s = baseFiles.Split(New Char() {vbTab})(0)
            Else
                s = If(_src Is Nothing, "", _src)
            End If
            If Not Absolute Then Return s
            ' An empty mask resolves to the working folder itself.
            Return FullPath(s)
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _src = Nothing
                Exit Property
            End If
            ValidateMask(value)
            _src = value
        End Set
    End Property

    Public Property Tgt(Optional ByVal absolute As Boolean = False) As String Implements _IVelrerenBatch.Tgt
        Get
            Dim s As String
            ' With no mask set, the second file named in the template XML serves as the target.
            If _src Is Nothing AndAlso _tgt Is Nothing AndAlso baseFiles IsNot Nothing Then
                s = baseFiles.Split(New Char() {vbTab})(1)
            Else
                s = If(_tgt Is Nothing, "", _tgt)
            End If
            If Not absolute Then Return s
            Return FullPath(s)
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _tgt = Nothing
                Exit Property
            End If
            ValidateMask(value)
            _tgt = value
        End Set
    End Property

    Public Property Rep(Optional Absolute As Boolean = False) As String Implements _IVelrerenBatch.Rep
        Get
            If Absolute Then
                Return FullPath(_rep)
            Else
                Return If(_rep Is Nothing, "", _rep)
            End If
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _rep = Nothing : Exit Property
            End If
            ValidateFolder(value)
            _rep = value
        End Set
    End Property
    Public Property Log(Optional Absolute As Boolean = False) As String Implements _IVelrerenBatch.Log
        Get
            If Absolute Then
                Return FullPath(_log)
            Else
                Return If(_log Is Nothing, "", _log)
            End If
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _log = Nothing : Exit Property
            End If
            ValidateLog(value)
            _log = value
        End Set
    End Property

    Public Property Match As MatchType Implements _IVelrerenBatch.Match
        Get
            Return base.Pairs.MatchType
        End Get
        Set(value As MatchType)
            ' The match type is changed only when no template XML is set; with an XML the loaded
            ' project decides it and the assignment is ignored.
            If String.IsNullOrWhiteSpace(Me.Xml(False)) Then
                base.Pairs.MatchType = value
            End If
        End Set
    End Property
    <XmlIgnore>
    Public Property Report As Dorveren.ReportType Implements _IVelrerenBatch.Report
        Get
            ' Report and Highlight pass straight through to base.Settings, so values set before
            ' Xml are lost when LoadBase replaces base.
            Return base.Settings.Report
        End Get
        Set(value As Dorveren.ReportType)
            base.Settings.Report = value
        End Set
    End Property

    ''' <summary>Report written as its number, as Settings writes it: the negative values have no XmlEnum.</summary>
    <XmlElement("Report"), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Property ReportCode As Integer
        Get
            Return Report
        End Get
        Set(value As Integer)
            Report = CType(value, Dorveren.ReportType)
        End Set
    End Property

    Public Property Highlight As HighlightType Implements _IVelrerenBatch.Highlight
        Get
            Return base.Settings.Highlight
        End Get
        Set(value As HighlightType)
            base.Settings.Highlight = value
        End Set
    End Property

    Public ReadOnly Property TemplateProject As _IVelrerenProject Implements _IVelrerenBatch.TemplateProject
        Get
            If base Is Nothing Then
                Return Nothing
            Else
                Return base.ToInterop
            End If
        End Get
    End Property
    Private _current As _IVelrerenProject
    ''' <summary>
    ''' May be in use.
    ''' </summary>
    ''' <remarks>Pay no attention until value is attached.
    ''' </remarks>
    <XmlIgnore>
    Public Property CurrentProject As _IVelrerenProject Implements _IVelrerenBatch.CurrentProject
        Get
            Return _current
        End Get
        Set(value As _IVelrerenProject)
            _current = value
        End Set
    End Property
    <XmlIgnore> _
        Public Property IsCancelled As Boolean Implements _IVelrerenBatch.IsCancelled

    Public ReadOnly Property BaseApp As Dorveren.Application
        Get
            Return My.Globals.sy
        End Get
    End Property
#End Region
#Region "methods"
    Public Sub New(Dummy As Object)
        Dim baseDir = My.Computer.FileSystem.CurrentDirectory
        ' Uses the current directory unless it is the program's own folder or cannot be written;
        ' otherwise the user's documents folder becomes the working folder.
        If Not baseDir.Equals(My.Application.Info.DirectoryPath, StringComparison.InvariantCultureIgnoreCase) AndAlso
            GetFolderCanWrite(baseDir) Then
            Dir = baseDir
        Else
            Dir = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        End If
        ' InitBase must run after Dir: _xml is still Nothing, so the Dir setter does not call
        ' LoadBase, and base only exists once InitBase returns.
        InitBase()
    End Sub

    ''' <summary>For the XmlSerializer of Save.</summary>
    Private Sub New()
        ' XmlSerializer needs a parameterless constructor; this one starts from the same defaults
        ' as the public one before the stored properties are applied.
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Collect files based on the match pattern
    ''' </summary>
    ''' <returns>
    ''' An array of tab-delimited string
    '''  </returns>
    ''' <remarks>NB presence of tab as delimiter</remarks>
    Public Function GetFiles(Optional id As SideID = -1) As String() Implements _IVelrerenBatch.GetFiles
        Return GetFilePairs(Me, id)
    End Function

    ''' <summary>
    ''' Get the XML in Text form (for external inspection)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TemplateXML() As String Implements _IVelrerenBatch.TemplateXML
        Return base.ToString
    End Function
    ''' <summary>
    ''' Save  to .batch in CurrentDir
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save() Implements _IVelrerenBatch.Save
        ' The file is always named batch.xml and lands in the working folder, overwriting any
        ' earlier save there.
        Dim path = IO.Path.Combine(_dir, "batch.xml")

        Using X As System.Xml.XmlWriter = XMLAuthor(path, True, False)
            XmlSerializer.FromTypes(New System.Type() {GetType(Interop.Batch)})(0).Serialize(X, Me, XMLEmptyNameSpace)
        End Using
        Console.WriteLine("Saved to: {0}", path)
    End Sub

    Public Function IsValid() As Boolean Implements _IVelrerenBatch.IsValid
        Dim valid As Boolean = True

        ' Checks run in order and the first four return at once; the report and log checks only
        ' set valid to False, so each of their problems is reported.
        If (_src Is Nothing OrElse _tgt = Nothing) AndAlso baseFiles Is Nothing Then
            OnFeedback(FeedbackType.warning, "No files defined")
            Return False
        End If

        If Batch.GetFileCount(Src(True)) = 0 Then
            OnFeedback(FeedbackType.warning, "No source files found.")
            Return False
        End If

        If Batch.GetFileCount(Tgt(True)) = 0 Then
            OnFeedback(FeedbackType.warning, "No target files found.")
            Return False
        End If

        'Check if the files can be extracted
        Try
            ' GetFilePairs throws for unusable combinations such as identical masks, and those
            ' messages are turned into an error feedback.
            If GetFiles().Length = 0 Then
                OnFeedback(FeedbackType.warning, "No matching files found")
                valid = False
            End If
        Catch ex As Exception
            OnFeedback(FeedbackType.error, "Batch.GetFiles: " & ex.Message)
            Return False
        End Try

        'check report folder
        If Report Then
            If Not IO.Directory.Exists(Rep(True)) Then
                valid = False
                OnFeedback(FeedbackType.warning, "Report folder doesn't exist")
            ElseIf Not Batch.GetFolderCanWrite(Rep(True)) Then
                valid = False
                OnFeedback(FeedbackType.warning, "No write access to report folder")
            End If
        End If

        If _log IsNot Nothing Then
            Dim p = Path.GetDirectoryName(Log(True))
            Dim f = Path.GetFileName(Log(True))
            ' A log path whose last part has no dot is treated as a folder, so that whole path is
            ' checked rather than its parent.
            If f.Length > 0 And Not f.Contains(".") Then
                p = Log(True)
            End If
            If Not IO.Directory.Exists(p) Then
                valid = False
                OnFeedback(FeedbackType.warning, "log folder doesn't exist")
            ElseIf Not Batch.GetFolderCanWrite(p) Then
                valid = False
                OnFeedback(FeedbackType.warning, "No write access to log folder")
            End If
        End If
        Return valid
    End Function
    Private Sub InitBase()
        ' Fresh template: settings cleared, all 8 low include flags set (255) and matching by
        ' name; LoadBase uses this when no XML file is available.
        base = New Dorveren.Project() With {.PreventArrange = True}
        base.Settings.Clear()
        base.Pairs.MatchInclude = CType(255, MatchIncludeFlag)
        base.Pairs.MatchType = MatchType.AllByName
    End Sub
    Private Sub LoadBase()
        Dim sXmlPath As String = Xml(True)
        If String.IsNullOrEmpty(sXmlPath) OrElse Not File.Exists(sXmlPath) Then
            baseFiles = Nothing
            InitBase()
            Exit Sub
        End If
        ' File names are taken before XMLOpen, which strips them from the project it returns with
        ' RemoveFiles True.
        baseFiles = XMLExtractFiles(sXmlPath)
        Me.base = XMLOpen(sXmlPath, True)
    End Sub

    Private Function FullPath(path As String) As String
        ' A null or empty path is not rooted, so it resolves to _dir itself; a rooted path is
        ' returned unchanged.
        Return If(IO.Path.IsPathRooted(path), path, IO.Path.Combine(If(_dir, ""), If(path, "")))
    End Function

    Private Function RelativePath(sPath As String, sRoot As String) As String
        If Not String.IsNullOrEmpty(sRoot) Then
            ' The prefix test ignores case, so with root "C:\work\" the path "c:\Work\in\a.xls"
            ' becomes "in\a.xls"; a path outside the root keeps its full form.
            If sPath.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase) Then
                'remove root if it is there.
                sPath = sPath.Substring(sRoot.Length)
                'for good measure, remove any leading delimiters...
                If sPath.StartsWith(IO.Path.DirectorySeparatorChar) Then
                    sPath = sPath.Substring(1)
                End If
            End If
            'change alternate delimiters to default delimiter
            If sPath.Contains(IO.Path.AltDirectorySeparatorChar) Then
                ' Separators are normalised only when a root is given; with an empty root the path
                ' is returned unchanged.
                sPath = sPath.Replace(IO.Path.AltDirectorySeparatorChar, IO.Path.DirectorySeparatorChar)
            End If
        End If
        Return sPath
    End Function

    Private Sub ValidateFolder(ByRef s As String)
        If String.IsNullOrWhiteSpace(s) Then s = String.Empty : Exit Sub
        ' Each Validate routine resolves relative input against _dir, checks the disk, makes it
        ' absolute and then stores it relative to _dir through RelativePath.
        If Not IO.Path.IsPathRooted(s) Then s = IO.Path.Combine(If(_dir, ""), s)
        If Not IO.Directory.Exists(s) Then Throw New IO.DirectoryNotFoundException("Directory not found: " & IO.Path.GetDirectoryName(s))
        s = IO.Path.GetFullPath(s)
        ' The trailing separator lets RelativePath strip the root cleanly and marks the value as a
        ' folder.
        If Not s.EndsWith(IO.Path.DirectorySeparatorChar) Then s &= IO.Path.DirectorySeparatorChar
        s = RelativePath(s, _dir)
    End Sub
    Private Sub ValidateFile(ByRef s As String)
        If String.IsNullOrWhiteSpace(s) Then s = String.Empty : Exit Sub
        If Not IO.Path.IsPathRooted(s) Then s = IO.Path.Combine(If(_dir, ""), s)
        If Not IO.File.Exists(s) Then Throw New IO.FileNotFoundException("File not found", s)
        s = IO.Path.GetFullPath(s)
        s = RelativePath(s, _dir)
    End Sub
    Private Sub ValidateLog(ByRef s As String)
        If String.IsNullOrWhiteSpace(s) Then s = String.Empty : Exit Sub
        If Not IO.Path.IsPathRooted(s) Then s = IO.Path.Combine(If(_dir, ""), s)
        ' An existing folder gets the default file name VelrerenLog.txt.
        If IO.Directory.Exists(s) Then
            Dim di As New IO.DirectoryInfo(s)
            s = IO.Path.Combine(di.FullName, "VelrerenLog.txt")
            s = IO.Path.GetFullPath(s)
        Else
            Dim sExt = IO.Path.GetExtension(s)
            Dim sFile = IO.Path.GetFileName(s)
            Dim sDir = IO.Path.GetDirectoryName(s)
            If Not IO.Directory.Exists(sDir) Then Throw New IO.DirectoryNotFoundException("Directory not found: " & sDir)
            sDir = IO.Path.GetFullPath(sDir)

            ' Extensions shorter than 4 characters, counting the dot, are replaced: "run" and
            ' "run.lg" both become "run.txt", while "run.log" is kept.
            If sExt.Length < 4 Then sFile = IO.Path.GetFileNameWithoutExtension(s) & ".txt"
            s = IO.Path.Combine(sDir, sFile)
        End If
        s = RelativePath(s, _dir)
    End Sub
    Public Sub ValidateMask(ByRef s As String)
        If String.IsNullOrWhiteSpace(s) Then s = String.Empty : Exit Sub
        'Verify mask - mask may designate non-existant file.
        If Not IO.Path.IsPathRooted(s) Then s = IO.Path.Combine(If(_dir, ""), s)
        ' Separators are unified first so that LastIndexOf finds the final segment whatever
        ' separator the caller typed.
        If s.Contains(IO.Path.AltDirectorySeparatorChar) Then s = s.Replace(IO.Path.AltDirectorySeparatorChar, IO.Path.DirectorySeparatorChar)
        Dim i As Integer = s.LastIndexOf(IO.Path.DirectorySeparatorChar)
        ' A last segment made only of word characters, like "reports" in "C:\in\reports", is taken
        ' as a folder and gets a separator, so the mask becomes every .xls* file in it; "book1.x"
        ' contains a dot and stays a file mask.
        If Regex.Match(s.Substring(i + 1), "\W").Length = 0 Then s &= IO.Path.DirectorySeparatorChar
        Dim sFile As String
        Dim sDir = IO.Path.GetDirectoryName(s)
        If Not IO.Directory.Exists(sDir) Then Throw New IO.DirectoryNotFoundException("Directory not found: " & sDir)
        sDir = IO.Path.GetFullPath(sDir)
        sFile = IO.Path.GetFileName(s)
        Dim sBase = IO.Path.GetFileNameWithoutExtension(s)
        Dim sExt = IO.Path.GetExtension(s)
        ' Masks default to spreadsheet files: an empty name gives "*.xls*", a name without
        ' extension gets ".xls*", and ".*", ".???" or ".????" become ".xls*", so "a.*" becomes
        ' "a.xls*".
        If String.IsNullOrWhiteSpace(sFile) Then
            sFile = "*.xls*"
        ElseIf String.IsNullOrWhiteSpace(sExt) Then
            sFile &= ".xls*"
        ElseIf sExt.Equals(".*") OrElse sExt.Equals(".???") OrElse sExt.Equals(".????") Then
            sFile = sBase & ".xls*"
        End If
        ' A mask is accepted only if it matches at least one existing file at the time it is set.
        If GetFolderFiles(sDir, sFile).FirstOrDefault Is Nothing Then
            Throw New ArgumentException("No files found with mask")
        End If
        s = IO.Path.Combine(sDir, sFile)
        s = RelativePath(s, _dir)
    End Sub

    Private Class PathComparer
        Implements IEqualityComparer(Of String)

        ''' <summary>
        ''' Two paths are equal when their file names match ignoring case, whatever their folders;
        ''' GetFilePairs uses this to find files present on one side only.
        ''' </summary>
        Public Function Equals1(ByVal x As String, ByVal y As String) As Boolean Implements IEqualityComparer(Of String).Equals
            Return Path.GetFileName(x).ToLowerInvariant.Equals(Path.GetFileName(y).ToLowerInvariant)
        End Function
        Public Function GetHashCode1(ByVal x As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
            Return Path.GetFileName(x).ToLowerInvariant.GetHashCode
        End Function
    End Class
    Private Class LowerCaseStringComparer
        Implements IEqualityComparer(Of String)

        Public Function Equals1(ByVal x As String, ByVal y As String) As Boolean Implements IEqualityComparer(Of String).Equals
            ' Whole strings are compared ignoring case, and the hash uses the lower-case form so
            ' equal strings hash alike.
            Return x.Equals(y, StringComparison.InvariantCultureIgnoreCase)
        End Function
        Public Function GetHashCode1(ByVal x As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
            Return x.ToLowerInvariant.GetHashCode
        End Function
    End Class

    Public Shared Function GetFilePairs(bt As _IVelrerenBatch, Optional id As SideID = -1) As String()
        Dim result As New List(Of String)
        Try
            ' Both masks are used as full paths, so relative masks resolve against the batch's
            ' working folder.
            Dim fmasks = New String() {bt.Src(True), bt.Tgt(True)}
            Dim dirs() = {Path.GetDirectoryName(fmasks(0)), Path.GetDirectoryName(fmasks(1))}
            Dim files() = {Path.GetFileName(fmasks(0)), Path.GetFileName(fmasks(1))}
            'Check directories 
            If Not IO.Directory.Exists(dirs(0)) Then Throw New ArgumentException("Invalid source directory")
            If Not IO.Directory.Exists(dirs(1)) Then Throw New ArgumentException("Invalid target directory")

            Dim lstSrc = GetFolderFiles(dirs(0), files(0))
            Dim lstTgt = GetFolderFiles(dirs(1), files(1))

            If lstSrc.Count = 0 Then Throw New ArgumentException("No source files found.")
            If lstTgt.Count = 0 Then Throw New ArgumentException("No target files found.")

            ' With the single-file cases, pairs are built only when id is SideID.none; asking for
            ' one side returns an empty array there.
            If lstSrc.Count = 1 AndAlso lstTgt.Count = 1 Then
                If id = SideID.none Then result.Add(lstSrc(0) & vbTab & lstTgt(0))
            ElseIf lstSrc.Count = 1 AndAlso lstTgt.Count > 1 Then
                Dim src = lstSrc(0)
                If id = SideID.none Then result = (From f In lstTgt Select src & vbTab & f).ToList
            ElseIf lstTgt.Count = 1 AndAlso lstSrc.Count > 1 Then
                Dim tgt = lstTgt(0)
                If id = SideID.none Then result = (From f In lstSrc Select f & vbTab & tgt).ToList
            ElseIf String.Compare(dirs(0), dirs(1), True) = 0 Then
                If id = SideID.none Then
                    If String.Compare(files(0), files(1), True) = 0 Then
                        Throw New ArgumentException("Source and Target are the same")
                    End If
                    If lstSrc.Count = lstTgt.Count Then
                        result = lstSrc.Select(Function(src, i) src & vbTab & lstTgt(i)).ToList
                    Else
                        Throw New ArgumentException("Source and Target are the same/similar: Can only match if both produce same number of files.")
                    End If
                    ' Overlapping masks can put the same file on both sides of a pair; such pairs
                    ' are dropped rather than compared with themselves.
                    Dim lstSame As New List(Of String)
                    For Each s In result
                        If s.Split(New Char() {vbTab})(0).Equals(s.Split(New Char() {vbTab})(1), StringComparison.InvariantCultureIgnoreCase) Then
                            lstSame.Add(s)
                        End If
                    Next
                    If lstSame.Count Then
                        result = result.Except(lstSame).ToList
                    End If

                End If
            Else

                Select Case id
                    Case SideID.src
                        ' Files found only in the source folder, matched by name alone, each
                        ' followed by a tab so the target field stays empty.
                        result = lstSrc.Except(lstTgt, New PathComparer()).Select(Function(s) s & vbTab).ToList
                    Case SideID.tgt
                        ' Files found only in the target folder, each preceded by a tab so the
                        ' source field stays empty.
                        result = lstTgt.Except(lstSrc, New PathComparer()).Select(Function(t) vbTab & t).ToList
                    Case Else
                        ' Default case: a file is paired with the file of the same name in the
                        ' other folder, ignoring case, and unmatched names are left out.
                        result = (From s In lstSrc
                                  Join t In lstTgt On Path.GetFileName(s).ToLowerInvariant Equals Path.GetFileName(t).ToLowerInvariant
                                  Select s & vbTab & t).ToList

                End Select
            End If
        Catch ex As Exception
            Throw
        End Try
        Return result.ToArray
    End Function
    Public Shared Function GetFolderFiles(sFldr As String, sPattern As String) As List(Of String)
        If Not IO.Directory.Exists(sFldr) Then Return New List(Of String)
        ' Both pattern and names are lowered, so the VB Like match ignores case; Like also treats
        ' "#" as any digit and "[...]" as a character set.
        sPattern = sPattern.ToLowerInvariant
        Dim arFiles = (From sFull In IO.Directory.GetFiles(sFldr)
                       Where IO.Path.GetFileName(sFull).ToLowerInvariant Like sPattern
                       ).OrderBy(Function(s) s)
        Return arFiles.ToList
    End Function
    Public Shared Function GetFolderCanWrite(path As String) As Boolean
        Try
            ' Rules are read for the current user's SID and group SIDs, including inherited ones.
            Dim aclRules As System.Security.AccessControl.AuthorizationRuleCollection = File.GetAccessControl(path).GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
            Dim groups As Security.Principal.IdentityReferenceCollection = Security.Principal.WindowsIdentity.GetCurrent.Groups
            Dim me_User As String = Security.Principal.WindowsIdentity.GetCurrent.User.Value
            ' A deny rule covering WriteData for the user or any of its groups wins over every
            ' allow rule.
            If aclRules.OfType(Of System.Security.AccessControl.FileSystemAccessRule).Any(
       Function(r) If(groups.Contains(r.IdentityReference) OrElse r.IdentityReference.Value = me_User,
             (r.AccessControlType = Security.AccessControl.AccessControlType.Deny) AndAlso r.FileSystemRights.HasFlag(Security.AccessControl.FileSystemRights.WriteData),
             False)) Then
                Return False
            End If
            ' Without a deny, writing counts as possible only if some matching allow rule grants
            ' WriteData.
            Return aclRules.OfType(Of System.Security.AccessControl.FileSystemAccessRule).Any(
                    Function(r) If(groups.Contains(r.IdentityReference) OrElse r.IdentityReference.Value = me_User,
                        (r.AccessControlType = Security.AccessControl.AccessControlType.Allow) AndAlso r.FileSystemRights.HasFlag(Security.AccessControl.FileSystemRights.WriteData),
                        False))
        Catch ex As PlatformNotSupportedException
            ' No ACLs here (Mono): nothing can deny the write, which reports its own error.
            Return IO.Directory.Exists(path)
        Catch ex As Exception
            ' Any other failure, such as a missing path or no right to read the ACL, is written to
            ' the console and reported as not writable.
            Console.WriteLine("Error in Batch.GetFolderCanWrite " & path)
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
    Public Shared Function GetFileCount(path As String) As Integer
        If path.Length > 0 Then
            Try
                Dim sDir = IO.Path.GetDirectoryName(path)
                Dim sFile = IO.Path.GetFileName(path)
                ' A path without wildcards that names an existing folder is counted as every .xls*
                ' file in that folder; anything else is split into folder and file pattern.
                If IO.Directory.Exists(sDir) AndAlso sFile.Length > 0 AndAlso Not (sFile.Contains("?") OrElse sFile.Contains("*")) AndAlso IO.Directory.Exists(path) Then
                    sDir = New IO.DirectoryInfo(path).FullName
                    sFile = "*.xls*"
                End If

                If IO.Directory.Exists(sDir) Then
                    Return GetFolderFiles(sDir, sFile).Count
                End If
            Catch ex As Exception
            End Try
        End If
        Return 0
    End Function


    Public Shared Function XMLOpen(sXmlPath As String, RemoveFiles As Boolean) As Dorveren.Project
        If String.IsNullOrEmpty(sXmlPath) Then Return Nothing
        If Not IO.File.Exists(sXmlPath) Then Return Nothing

        Dim X As New XmlDocument
        X.Load(sXmlPath)

        'democratize the project to remove filenames.
        If RemoveFiles Then
            Try
                ' The Files node's children and attributes are cleared so the template keeps its
                ' settings but no file names; a missing node is ignored.
                X.DocumentElement.SelectSingleNode("Project/Files").RemoveAll()
            Catch ex As Exception
            End Try
        End If
        Return Dorveren.Project.DeSerialize(X.OuterXml)
    End Function


    ''' <summary>
    ''' Support retreival of tab-delimited file pair from legacy batch file
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function XMLExtractFiles(sXmlPath As String) As String
        If String.IsNullOrEmpty(sXmlPath) Then Return Nothing
        If Not IO.File.Exists(sXmlPath) Then Return Nothing
        Dim ar(1) As String
        Dim X As New XmlDocument
        X.Load(sXmlPath)
        Try
            ' A name missing from the XML, or naming a file that no longer exists, leaves its slot
            ' Nothing.
            ar(0) = X.DocumentElement.SelectSingleNode("Project/Files/FileName0").InnerText
            If ar(0) IsNot Nothing Then
                If Not File.Exists(ar(0)) Then ar(0) = Nothing
            End If
        Catch ex As Exception

        End Try
        Try
            ar(1) = X.DocumentElement.SelectSingleNode("Project/Files/FileName1").InnerText
            If ar(1) IsNot Nothing Then
                If Not File.Exists(ar(1)) Then ar(1) = Nothing
            End If
        Catch ex As Exception
        End Try
        ' Both files must be usable, otherwise no pair is returned; a good result looks like
        ' "C:\a.xls" & tab & "C:\b.xls".
        If ar(0) IsNot Nothing AndAlso ar(1) IsNot Nothing Then
            Return String.Join(vbTab, ar)
        Else
            Return Nothing
        End If
    End Function
#End Region

    Public Overrides Function ToString() As String
        'Console message.
        Dim result As StringBuilder = New StringBuilder
        result.AppendLine("Variables")
        result.AppendFormat(fmtLine, "dir", Dir)
        result.AppendFormat(fmtBase, "src", Src())
        ' File counts come from the absolute masks, while the lines show the masks as stored,
        ' usually relative to dir.
        If Not String.IsNullOrEmpty(Src()) Then result.AppendFormat(" ({0} files)" & vbCrLf, Batch.GetFileCount(Src(True))) Else result.AppendLine()
        result.AppendFormat(fmtBase, "tgt", Tgt())
        If Not String.IsNullOrEmpty(Tgt()) Then result.AppendFormat(" ({0} files)" & vbCrLf, Batch.GetFileCount(Tgt(True))) Else result.AppendLine()
        result.AppendFormat(fmtLine, "xml", Xml())
        result.AppendFormat(fmtLine, "rep", Rep)
        result.AppendFormat(fmtLine, "log", Log)
        result.AppendLine("Tools")
        ' Marks the match setting as coming from the template XML, where the Match setter has no
        ' effect.
        Dim sDef = If(String.IsNullOrWhiteSpace(Xml()), "", " (Defined in XML!)")
        ' The pair count is shown only for MatchType.Manual (0).
        If Match = MatchType.Manual Then
            result.AppendFormat(fmtLine, String.Format("M={0}", CInt(Match)), String.Format("Match    : {0} with {1} pairs.{2}", Match, base.Pairs.Count, sDef))
        Else
            result.AppendFormat(fmtLine, String.Format("M={0}", CInt(Match)), String.Format("Match    : {0}{1}", Match, sDef))
        End If
        result.AppendFormat(fmtLine, "R=" & CType(Report, Integer), String.Format("Report   : {0}", Report))
        result.AppendFormat(fmtLine, "H=" & CType(Highlight, Integer), String.Format("Highlight: {0}", Highlight))
        Return result.ToString
    End Function

End Class
End Namespace
