Option Explicit On
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows

Namespace Interop
'V11.4.2312.1 Initial version for COM Interop

#Region "Files"

    <Guid("C0010011-C300-11e2-a2b2-c485081a6f2a")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(_IVelrerenFiles))>
    <Description("The Files contains the workbooks to be compared.
    Child of Project.")>
    Public Class Files : Inherits StandardOleMarshalObject : Implements _IVelrerenFiles

        Private base As Dorveren.Files
        Public Sub New(files As Dorveren.Files)
            base = files
        End Sub

        Public ReadOnly Property IsValid As Boolean Implements _IVelrerenFiles.IsValid
            Get
                Return base.IsValid
            End Get
        End Property

        Public ReadOnly Property FileName(id As SideID) As String
            Get
                Return base(id).Name
            End Get
        End Property

        Public ReadOnly Property Workbook(id As SideID) As Microsoft.Office.Interop.Excel.Workbook Implements _IVelrerenFiles.Workbook
            Get
                Dim tmp = base(id)
                tmp.Workbook.IsNada
                Return tmp.Workbook
            End Get
        End Property

        ''' <summary>
        ''' Load two files for comparison.
        ''' </summary>
        Public Sub Load(FileName0 As String, FileName1 As String, Optional NoArrange As Boolean = False) Implements _IVelrerenFiles.Load
            With base
                If NoArrange Then .Project.PreventArrange = True
                .Clear()
                .File(SideID.src).Name = FileName0
                .File(SideID.tgt).Name = FileName1
                If Not .IsValid Then _
                    Throw New ArgumentException("File load error:" & vbLf &
                                                 "File0 valid? " & vbTab & .File(SideID.src).IsValid & vbLf &
                                                 "File1 valid? " & vbTab & .File(SideID.tgt).IsValid)
            End With
        End Sub

        Public Sub Save(Save0 As Boolean, Save1 As Boolean, Optional Path0 As String = Nothing, Optional Path1 As String = Nothing) Implements _IVelrerenFiles.Save
            Dim doSave = {Save0, Save1}
            Dim paths = {Path0, Path1}
            Dim nm = {"Source", "Target"}
            For id As SideID = SideID.src To SideID.tgt
                If doSave(id) Then
                    With base(id)
                        If .Workbook IsNot Nothing Then
                            If .Workbook.IsNada Then Throw New Exception(nm(id) & " workbook is disconnected")
                            If Not .Workbook.FullName.Equals(.Name, StringComparison.InvariantCultureIgnoreCase) _
                               AndAlso String.IsNullOrEmpty(paths(id)) _
                               Then paths(id) = .Name               ' If it was changed since Load, save as the new Name
                            If String.IsNullOrEmpty(paths(id)) _
                               OrElse .Workbook.FullName.Equals(paths(id), StringComparison.InvariantCultureIgnoreCase) _
                               Then ' Saving to same filename
                                .Workbook.Save
                            Else
                                ' If a workbook with that file name is already open, save a copy instead
                                Dim bk = IO.Path.GetFileName(paths(id))
                                Dim open = xl.GetOpenWorkbook(bk)
                                If open IsNot Nothing Then
                                    If .Workbook IsNot open Then
                                        If open.FullName.Equals(paths(id)) _
                                           Then Throw New Exception(nm(id) & " workbook cannot be saved. " & "Workbook with that full path is currently open.")
                                        If File.Exists(paths(id)) Then File.Delete(paths(id))
                                        .Workbook.SaveCopyAs(paths(id))
                                    Else
                                        .Workbook.SaveAs(paths(id))
                                    End If
                                Else
                                    .Workbook.SaveAs(paths(id))
                                End If
                            End If
                        End If
                    End With
                End If
            Next
        End Sub

    End Class

#End Region '/Files

#Region "Application"

    <Guid("C0010011-C000-11e2-a2b2-c485081a6f2a")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(_IVelrerenApplication))>
    <Description("The Application is the root object. Use Excel.Application.ComAddins.Item(""Dorveren.Addin"").Object to retrieve an instance.
    Requires a Developer License.")>
    Public Class Application : Inherits StandardOleMarshalObject : Implements _IVelrerenApplication

        Private ReadOnly base As Dorveren.Application
        Protected Friend Sub New(velreren As Dorveren.Application)
            base = velreren
        End Sub

        Public Property DisplayUI As Boolean Implements _IVelrerenApplication.DisplayUI
            <Description("Display the Dorveren UI.")>
            Get
                Return UI.IsOpen
            End Get
            Set(value As Boolean)
                If value Then
                    UI.Show()
                    Return
                End If
                UI.Hide()
            End Set
        End Property

        ''' <summary>Returns the most recent Project, or Nothing if New/Open was not yet called.</summary>
        Public ReadOnly Property ActiveProject As _IVelrerenProject Implements _IVelrerenApplication.ActiveProject
            Get
                If base.ActiveProject Is Nothing Then Return Nothing
                If base.ActiveProject.IsDisposed Then Throw New ObjectDisposedException("ActiveProject", "The last project is no longer available. Call NewProject to create a new one.")
                RequireDevLicense()
                UI.InitForCOM ' Normally, the UI is loaded at start to catch any ArrangeWindows. Hidden means this is the first call
                Return base.ActiveProject.ToInterop
            End Get
        End Property

        ''' <summary>Create a new Project with clean settings and return it.</summary>
        Public Function NewProject() As _IVelrerenProject Implements _IVelrerenApplication.NewProject
            RequireDevLicense()
            UI.InitForCOM ' Normally, the UI is loaded at start to catch any ArrangeWindows. Hidden means this is the first call
            Dorveren.Project.Create()
            Dim proj = sy.ActiveProject

            ' Start the project w/ a clean set of default values
            proj.Settings.Clear()
            With proj.Pairs
                .MatchInclude = MatchIncludeFlag.None
                .MatchProperty = MatchProperty.Name
                .MatchScope = MatchScope.None
            End With
            Return proj.ToInterop
        End Function

        Public Function OpenProject(FileName As String) As _IVelrerenProject Implements _IVelrerenApplication.OpenProject
            RequireDevLicense()
            UI.InitForCOM ' Normally, the UI is loaded at start to catch any ArrangeWindows. Hidden means this is the first call
            ' This loads the project but doesn't call Execute.
            Dim msg = String.Empty
            Dim proj = Dorveren.Project.Open(FileName, msg)
            proj.PreventArrange = False
            sy.ActiveProject = proj
            Return sy.ActiveProject.ToInterop
        End Function

        Private Function RequireDevLicense() As Boolean
            If sy.License.Edition <> Licensing.Editions.Developer Then _
                Throw New Exception("Requires Developer License")
            Return True
        End Function

        ''' <summary>Create a new Batch.</summary>
        Public Function NewBatch() As _IVelrerenBatch Implements _IVelrerenApplication.NewBatch
            Return New Batch(Nothing)
        End Function

        ''' <summary>Run a BatchCompare with the specified Batch.</summary>
        Public Function RunBatch(batch As _IVelrerenBatch, Optional Save As Boolean = False) As Boolean Implements _IVelrerenApplication.RunBatch
            Dim cmpr As BatchCompare = Nothing
            Try
                RequireDevLicense()
                SetDpiAwareness() ' protect against Excel DPI scaling anomalies
                cmpr = New BatchCompare(batch)
                cmpr.Compare(Save)
            Catch ex As Exception
                batch.OnFeedback(FeedbackType.error, "Unhandled error in RunBatch" & vbLf & ex.Message)
                Return False
            Finally
                cmpr?.ShutDown(False)
            End Try
            Return True
        End Function

        ''' <summary>Run a BatchCompare with the specified Batch and show the results.</summary>
        Public Function RunAndShow(batch As _IVelrerenBatch) As Boolean Implements _IVelrerenApplication.RunAndShow
            Dim cmpr As BatchCompare = Nothing
            Try
                RequireDevLicense()
                SetDpiAwareness() ' protect against Excel DPI scaling anomalies
                cmpr = New BatchCompare(batch)
                Return cmpr.CompareAndShow
            Catch ex As Exception
                batch.OnFeedback(FeedbackType.error, "Unhandled error in RunAndShow" & vbLf & ex.Message)
                Return False
            Finally
                cmpr?.ShutDown(True)
            End Try
        End Function

        Friend Sub ShowInForeground() Implements _IVelrerenApplication.ShowInForeground
            If xl.Visible Then
                Dim hwnds As New List(Of IntPtr)
                If xl.IsMDI Then
                    hwnds.Add(xl.Handle)
                Else
                    With DirectCast(UI.mgr, UX.WndManager)
                        hwnds.Add(base.ActiveProject.Files.File(SideID.tgt).WindowHandleApp)
                        hwnds.Add(base.ActiveProject.Files.File(SideID.src).WindowHandleApp)
                        hwnds.Add(.Ovl.Handle)
                        hwnds.Add(.Wnd.Handle)
                    End With
                End If
                For Each h In hwnds : NativeMethods.SetTopMostNoActivate(h) : Next
                For Each h In hwnds : NativeMethods.SetTopLessNoActivate(h) : Next
            End If
        End Sub

        ''' <summary>Call TrackTraceHelper.TT</summary>
        ''' <param name="src">Use: Bin, Table, Project, Engine, Pair, Byte[], String, TimeSpan, Files, Settings, DBConnect, Result, Tracking, ColumnMapping</param>
        Public Sub TrackAndTrace(src As String, msg As String) Implements _IVelrerenApplication.TrackAndTrace
            TrackTraceHelper.TT(src, msg)
        End Sub

        Public Sub SetDpiAwareness()
            Try
                ' When Velreren v10.* was developed, the mainitained Excel window types were set as PER_MONITOR_DPI_AWARE.
                ' Starting with Velreren 11.2.2309.0, starting windows were set in app.manifest as SYSTEM_DPI_AWARE
                ' and Excel is set to ignore DPI (enabling --ForegroundWindow to fix positioning errors).
                ' WPF's Application.Current.Windows.Lef/Top/Width/Height can report incorrect (larger) dimensions.
                ' Reporting per monitor when using multiple monitors with different scaling renders screw-ups 
                ' (e.g. Table moved to Results will have an incorrectly sized window).
                ' SOLUTION: All instances running on the same machine need to work the same way (any exceptions will be ignored otherwise).
                ' Therefore, all instances need to be running the legacy DpiAwareness mode - System Aware
                ' The only way to guarantee the correct mode it to set it just in case.  Sigh.

                ' The highest DpiAwareness is required to be set before any windows are opened.
                ' Always do it in case DpiAwareness was set to FALSE (-1) and the calling process locks it in with FALSE (-1) to all child processes.
                If Dorveren.Wpf.DpiHelper.ProcessAwareness = NativeMethods.PROCESS_DPI_AWARENESS.PROCESS_PER_MONITOR_DPI_AWARE Then
                    NativeMethods.SetProcessDpiAwareness(NativeMethods.PROCESS_DPI_AWARENESS.PROCESS_SYSTEM_DPI_AWARE)
                    NativeMethods.SetThreadDpiAwarenessContext(NativeMethods.DPI_AWARENESS_CONTEXT.DPI_AWARENESS_CONTEXT_SYSTEM_AWARE)
                    TrackAndTrace("Console", "DpiAwareness set to SystemAware")
                End If
            Catch ex As Exception
                TrackAndTrace("Console", "Ignored exception in SetDpiAwareness")
            End Try
        End Sub

    End Class

#End Region 'Application

#Region "Pairs"

    <Guid("C0010011-C500-11e2-a2b2-c485081a6f2a")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(_IVelrerenPair))>
    <Description("The Pair specifies a pair of worksheets.
    Child of Pairs.")>
    Public Class Pair : Inherits StandardOleMarshalObject : Implements _IVelrerenPair

        Private base As Dorveren.Pair
        Public Sub New(pair As Dorveren.Pair)
            base = pair
        End Sub

        Public Property DBKeys As String Implements _IVelrerenPair.DBKeys
            Get
                Return base.DBKeys
            End Get
            Set(value As String)
                base.DBKeys = value
            End Set
        End Property

        Public Property DBOptions As DBOptionFlag Implements _IVelrerenPair.DBOptions
            Get
                Return base.DBOptions
            End Get
            Set(value As DBOptionFlag)
                base.DBOptions = value
            End Set
        End Property

        Public Property DBRow As Integer Implements _IVelrerenPair.DBRow
            Get
                Return base.DBRow
            End Get
            Set(value As Integer)
                base.DBRow = value
            End Set
        End Property

        Public ReadOnly Property IsValid As Boolean Implements _IVelrerenPair.IsValid
            Get
                Return base.IsValid
            End Get
        End Property

        Public ReadOnly Property Sheet(id As SideID) As Microsoft.Office.Interop.Excel.Worksheet Implements _IVelrerenPair.Sheet
            Get
                Return base(id).Worksheet
            End Get
        End Property

        Public ReadOnly Property SheetName(id As SideID) As String
            Get
                Return base(id).SheetName
            End Get
        End Property

        Public ReadOnly Property Range(id As SideID) As Microsoft.Office.Interop.Excel.Range Implements _IVelrerenPair.Range
            Get
                Return base(id).Range
            End Get
        End Property

        Public Property RangeAddr(id As SideID) As String Implements _IVelrerenPair.RangeAddr
            Get
                Return base(id).RangeAddr
            End Get
            Set(value As String)
                base(id).RangeAddr = value
            End Set
        End Property

        Public ReadOnly Property Results As _IVelrerenResults Implements _IVelrerenPair.Results
            Get
                Return New Results(base)
            End Get
        End Property

        Public Property WSOptions As WSOptionFlag Implements _IVelrerenPair.WSOptions
            Get
                Return base.WSOptions
            End Get
            Set(value As WSOptionFlag)
                base.WSOptions = value
            End Set
        End Property

        Public Sub Activate() Implements _IVelrerenPair.Activate
            base.Activate()
        End Sub

    End Class

    <Guid("C0010011-C400-11e2-a2b2-c485081a6f2a")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(_IVelrerenPairs))>
    <Description("The Pairs contains a list of Pair objects.
    Child of Project.")>
    Public Class Pairs : Inherits StandardOleMarshalObject : Implements _IVelrerenPairs

        Private ReadOnly base As Dorveren.Pairs
        Public Sub New(pairs As Dorveren.Pairs)
            base = pairs
        End Sub

        ''' <summary>Support for "For Each" syntax</summary>
        Public Function GetEnumerator() As IEnumerator Implements _IVelrerenPairs.GetEnumerator
            Return New Pairs.EnumeratorForCom(Me)
        End Function

        Default Public ReadOnly Property Item(index As Integer) As _IVelrerenPair
            Get
                Return base(index).ToInterop
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements _IVelrerenPairs.Count
            Get
                Return base.Count
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean Implements _IVelrerenPairs.IsValid
            Get
                Return base.IsValid
            End Get
        End Property

        Public Property MatchInclude As MatchIncludeFlag Implements _IVelrerenPairs.MatchInclude
            Get
                Return base.MatchInclude
            End Get
            Set(value As MatchIncludeFlag)
                base.MatchInclude = value
            End Set
        End Property

        Public Property MatchType As MatchType Implements _IVelrerenPairs.MatchType
            Get
                Return Settings.GetMatchType(base.MatchScope, base.MatchProperty)
            End Get
            Set(value As MatchType)
                base.MatchScope = Settings.GetMatchScope(value)
                base.MatchProperty = Settings.GetMatchProperty(value)
            End Set
        End Property

        Public Property PasswordList As String Implements _IVelrerenPairs.PasswordList
            Get
                Return String.Join(";", base.PasswordList)
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    base.PasswordList.Clear
                ElseIf value.Contains(";") Then
                    base.PasswordList = value.Split(";"c).ToList
                Else
                    base.PasswordList = {value}.ToList
                End If
                If base.Count <> 0 Then base.VerifyProtection(Nothing, Nothing)
            End Set
        End Property

        ''' <summary>Add pairs based on MatchType (MatchScope.All by default)</summary>
        Public Sub AddMatched() Implements _IVelrerenPairs.AddMatched
            If base.MatchScope = MatchScope.None Then base.MatchScope = MatchScope.All
            base.AddMatched
            If base.Count = 0 Then
                Throw New Exception("No matched pairs found. You must add pairs manually.")
            End If
        End Sub

        Public Function AddPair(Sheet0 As String, Sheet1 As String, Optional Range0 As String = Nothing, Optional Range1 As String = Nothing, Optional WSOptions As WSOptionFlag = -1, Optional DBKeys As String = Nothing, Optional DBRow As Integer = -1, Optional DBOptions As DBOptionFlag = -1) As _IVelrerenPair Implements _IVelrerenPairs.AddPair
            Return base.Add(Sheet0, Sheet1, Range0, Range1,
                            If(WSOptions < 0, CType(0, WSOptionFlag), WSOptions),
                            DBKeys, If(DBRow < 0, 0, DBRow), If(DBOptions < 0, CType(0, DBOptionFlag), DBOptions)).ToInterop
        End Function

        Public Sub Clear() Implements _IVelrerenPairs.Clear
            base.Project.ActivePair = Nothing
            base.UnloadObjects
            base.Clear(False)
        End Sub

        Public Sub Remove(index As Integer) Implements _IVelrerenPairs.Remove
            Dim removedPair = base(index)
            If base.Project.ActivePair Is removedPair Then base.Project.ActivePair = Nothing
            removedPair.Dispose()
            base.Remove(removedPair)
            If Count > 0 AndAlso base.Project.ActivePair Is Nothing Then base.First.Activate()
        End Sub

        ''' <summary>This enumerator provides support for "For Each" syntax (see GetEnumerator).</summary>
        <ComVisible(False)>
        Public Class EnumeratorForCom : Implements IEnumerator
            Private ReadOnly lst As Pairs
            Private pos As Integer = -1

            Sub New(lst As Pairs)
                Me.lst = lst
            End Sub

            Public ReadOnly Property Current() As Object Implements IEnumerator.Current
                Get
                    Try
                        Return lst(pos)
                    Catch e As IndexOutOfRangeException
                        Throw New InvalidOperationException()
                    End Try
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                pos += 1
                Return pos < lst.Count
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                pos = -1
            End Sub
        End Class

    End Class

#End Region

#Region "Project"

    <Guid("C0010011-C100-11e2-a2b2-c485081a6f2a")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(_IVelrerenProject))>
    <ComSourceInterfaces(GetType(_IVelrerenProjectEvents))>
    <Description("The Project contains Settings, Files, Pairs and Results.
    Child of Application.")>
    Public Class Project : Inherits StandardOleMarshalObject : Implements _IVelrerenProject

        Private Protected WithEvents base As Dorveren.Project
        Public Sub New(project As Dorveren.Project)
            base = project
        End Sub

        Private Sub OnProgress(Perc As Double) Handles base.Progress
            RaiseEvent Progress(Perc)
        End Sub

        Public ReadOnly Property Settings As _IVelrerenSettings Implements _IVelrerenProject.Settings
            Get
                Return base.Settings
            End Get
        End Property

        Public ReadOnly Property Files As _IVelrerenFiles Implements _IVelrerenProject.Files
            Get
                Return base.Files.ToInterop
            End Get
        End Property

        Public ReadOnly Property Pairs As _IVelrerenPairs Implements _IVelrerenProject.Pairs
            Get
                Return base.Pairs.ToInterop
            End Get
        End Property

        Public ReadOnly Property Results As _IVelrerenResults Implements _IVelrerenProject.Results
            Get
                Return New Results(base)
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean Implements _IVelrerenProject.IsDisposed
            Get
                Return base.IsDisposed
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean Implements _IVelrerenProject.IsValid
            Get
                Return base.IsValid
            End Get
        End Property

        ''' <summary>The workbook used to create reports from Project.</summary>
        Public ReadOnly Property ReportWorkbook As Microsoft.Office.Interop.Excel.Workbook Implements _IVelrerenProject.ReportWorkbook
            Get
                Return base.ReportWorkbook
            End Get
        End Property

        Public Sub Save(FileName As String) Implements _IVelrerenProject.Save
            If IsDisposed Then Throw New ObjectDisposedException("Project")
            Try
                Dorveren.Application.CalledFromInterop = True
                base.Save(FileName)
            Finally
                Dorveren.Application.CalledFromInterop = False
            End Try
        End Sub

        Public Sub Close(CloseFiles As Boolean, Optional DisplayUndo As Boolean = False) Implements _IVelrerenProject.Close
            If IsDisposed Then Exit Sub
            Try
                Dorveren.Application.CalledFromInterop = True
                base.UndoOverride = DisplayUndo
                base.Close(CloseFiles)
            Finally
                base.UndoOverride = Nothing
                Dorveren.Application.CalledFromInterop = False
            End Try
        End Sub

        Public Sub Execute() Implements _IVelrerenProject.Execute
            If IsDisposed Then Throw New ObjectDisposedException("Project")
            Try
                Dorveren.Application.CalledFromInterop = True

                With base
                    If .Files.IsValid AndAlso .Pairs.IsValid Then
                        If xl.Visible AndAlso UI.IsOpen Then UI.ArrangeWindows
                        .ExecuteScope = ExecuteScope.All
                        .Execute(True)
                        If .ActivePair Is Nothing Then .Pairs.First.Activate
                        .ActivePair.SelectCells(SideID.src, .ActivePair.Source.Worksheet.Cells(1), .ActivePair.Target.Worksheet.Cells(1), False, True)
                    End If
                End With

            Catch ex As Exception
                Try : Close(True) : Catch : End Try
                Throw
            Finally
                Dorveren.Application.CalledFromInterop = False
            End Try
        End Sub

        Public Event Progress As Dorveren.Project.ProgressEventHandler

    End Class

#End Region

End Namespace
