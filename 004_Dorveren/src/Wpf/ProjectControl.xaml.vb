' Drives the project page of a WPF control: it binds ribbon and page commands to the active
' Project, keeps the ribbon tabs and an inner TabControl in step, and shows execution progress.
' Startup runs in stages tracked by LoadState. The Loaded handler queues PostLoad at Background
' priority, PostLoad's completion sets Initialized and calls NagStart, and the countdown ends in
' NagDone, which loads the project and sets Done. Most Can* handlers answer only while IsReady
' holds and otherwise leave the event unhandled. Project.Execute is queued on the dispatcher and
' kept in dopExecProject, so the cancel, wait and completion handlers can reach the run, while
' SetProgress switches the results page between its progress and detail views.
Imports System.ComponentModel
Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading
Imports ActiproSoftware.Products.Ribbon
Imports ActiproSoftware.Windows.Controls.Ribbon.Input
Imports ActiproSoftware.Windows.DocumentManagement
Imports Dorveren.Wpf
Imports Dorveren.Wpf.Extensions
Imports Dorveren.Wpf.Localization
Imports Dorveren.Wpf.Utilities
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office
Imports RibbonControls = ActiproSoftware.Windows.Controls.Ribbon.Controls


Namespace Wpf
Partial Friend Class ProjectControl
    Inherits UserControl
    ''' <summary>
    ''' Scope saved by OnExecute before a run. ExecProject_Completed writes it back to
    ''' Project.ExecuteScope, so a Start that forces ExecuteScope.All leaves the user's choice
    ''' unchanged afterwards.
    ''' </summary>
    Private scope As ExecuteScope = ExecuteScope.All
    ''' <summary>
    ''' Raised from OnPropertyChanged with the actual width and height when MinHeight changes.
    ''' </summary>
    Friend Event MinSizeChanged(w As Double, h As Double)

    ''' <summary>
    ''' Startup stages. Other code compares them with &gt;=, &gt; and =, so the declared order
    ''' matters: Constructed, then Initialized after PostLoad completes, then Nagging while the
    ''' countdown runs, then Done after NagDone.
    ''' </summary>
    Friend Enum LoadStates
        Constructed
        Initialized
        Nagging
        Done
    End Enum
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Both pages start disabled and the ribbon collapsed. TabControl_SelectionChanged enables
        ' one page and shows the ribbon once tab 1 or 2 is selected.
        theSelect.IsEnabled = False
        theResult.IsEnabled = False
        theRibbon.Visibility = Visibility.Collapsed
        theTab.SelectedIndex = 0
        DataContext = My.Globals.sy
        ' Upgrade and Update are bound here instead of in InitializeCommandBindings, so they
        ' respond before PostLoad has run, unlike every other command of this control.
        CommandBindings.Add(New CommandBinding(Commands.Upgrade, AddressOf OnUpgrade))
        CommandBindings.Add(New CommandBinding(Commands.Update, AddressOf OnUpdate))
        TT("Wpf.ProjectControl", $"ctor<< rib:{theRibbon IsNot Nothing} sel:{theSelect IsNot Nothing} res:{theResult IsNot Nothing}")
    End Sub
    ''' <summary>
    ''' Countdown timer for the nag screen, ticking once per second. NagStart starts it; NagDone,
    ''' WaitForDispatcherOperations and OnShutdown stop it.
    ''' </summary>
    Private WithEvents nagTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(1000)}
    ''' <summary>
    ''' Queued Project.Execute from Project_Execute. A non-Nothing value means a run is queued or in
    ''' progress, which OnCancelExec and WaitForDispatcherOperations test; ExecProject_Completed
    ''' sets it back to Nothing.
    ''' </summary>
    Private WithEvents dopExecProject As DispatcherOperation
    ''' <summary>
    ''' Pending PostLoad queued by On_Loaded. It is cleared on completion, or when
    ''' WaitForDispatcherOperations aborts it.
    ''' </summary>
    Private WithEvents dopPostLoad As DispatcherOperation
    ''' <summary>
    ''' True only inside WaitForDispatcherOperations. LoadProject checks it and skips its loading
    ''' steps while it is set.
    ''' </summary>
    Private IsWaiting As Boolean
    Private ReadOnly nagsRandom As New Random()
    ''' <summary>
    ''' Remaining countdown value. Once it reaches 0, the next tick ends the nag screen.
    ''' </summary>
    Private nags As Integer
    ''' <summary>A project activated before PostLoad subscribed (COM, BatchCompare), activated by LoadProject.</summary>
    Private unseenProject As Project
    Private _LoadState As LoadStates = LoadStates.Constructed
    Private ReadOnly Property IsReady As Boolean
        Get
            ' Gate used by most Can* handlers and by SetProgress. Because AndAlso short-circuits,
            ' Project and My.Globals.xl.IsReady are read only after the loaded, enabled and
            ' dispatcher checks pass.
            Return IsLoaded AndAlso IsEnabled AndAlso Not Dispatcher.HasShutdownStarted AndAlso
                   Project IsNot Nothing AndAlso My.Globals.xl.IsReady
        End Get
    End Property
    ''' <summary>
    ''' Taskbar progress indicator. PostLoad sets it only when My.Globals.xl?.IsSDI() is true;
    ''' otherwise it stays Nothing and SetProgress skips it.
    ''' </summary>
    Friend Property tbProgress As Shell.TaskbarItemInfo
    Private Sub On_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Without My.Globals.xl nothing is queued. The control then stays in
        ' LoadStates.Constructed, and no bindings beyond Upgrade and Update are ever added.
        If My.Globals.xl Is Nothing Then Return
        Mouse.OverrideCursor = Cursors.AppStarting
        ' The ?. call yields a nullable Boolean, and GetValueOrDefault turns Nothing into False.
        ' Software rendering is therefore chosen only on an explicit True.
        If (My.Globals.xl?.HardwareAccelerationDisabled()).GetValueOrDefault() Then
            Dim hws As HwndSource = CType(PresentationSource.FromVisual(Me), HwndSource)
            If hws IsNot Nothing Then hws.CompositionTarget.RenderMode = RenderMode.SoftwareOnly
        End If
        ' Background priority runs PostLoad after pending layout and render work, so the control
        ' is drawn before the heavier initialization runs.
        dopPostLoad = Dispatcher.BeginInvoke(Sub() PostLoad(), DispatcherPriority.Background)
    End Sub
    Private Sub PostLoad()
        Try
            If (My.Globals.xl?.IsSDI()).GetValueOrDefault() Then tbProgress = CType(UI.mgr.TopElement, ProjectWindow).tbProgress
            theResult.InitializeControl()
            theSelect.InitializeControl()
            theRibbon.InitializeControl()
            InitializeHelpTopics()
            InitializeCommandBindings()
            EnsureStandardPopupAlignment()
            AddHandler SystemParameters.StaticPropertyChanged, AddressOf OnSystemPropertyChanged
            ' Labels are applied once here, after InitializeCommandBindings has added the bindings
            ' they relabel. Only then is the handler subscribed for later culture changes.
            OnUICultureChanged(Nothing, EventArgs.Empty)
            AddHandler CultureManager.UICultureChanged, AddressOf OnUICultureChanged
            AddHandler Dispatcher.ShutdownStarted, AddressOf OnShutdown
            AddHandler My.Globals.sy.ProjectActivate, AddressOf OnProjectActivate
            AddHandler My.Globals.sy.ProjectDispose, AddressOf OnProjectDispose
            ' A project activated before the handlers above were attached never reached
            ' OnProjectActivate. It is remembered so LoadProject can run that step for it.
            unseenProject = My.Globals.sy.ActiveProject

        Catch ex As Exception
            TT("Wpf.ProjectControl", $"PostLoad Exception:{ex.Message}")
            ' The failure is traced, then rethrown with the original exception kept as the inner
            ' exception.
            Throw New Exception("Wpf.ProjectControl. Critical error in PostLoad...", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only when PostLoad finishes. An operation aborted by WaitForDispatcherOperations raises
    ''' Aborted instead, so LoadState stays Constructed and no countdown starts.
    ''' </summary>
    Private Sub dopPostLoad_Completed(sender As Object, e As EventArgs) Handles dopPostLoad.Completed
        dopPostLoad = Nothing
        LoadState = LoadStates.Initialized
        My.Globals.Status(Nothing, Nothing, -1, -1)
        NagStart()
    End Sub
    Friend Sub OnShow()
        ' Once startup has reached Nagging or Done, LoadState is above Initialized. In NagStart
        ' only the evaluation branch with no license problem can then give a non-zero count.
        If LoadState >= LoadStates.Nagging Then NagStart()
    End Sub
    ''' <summary>
    ''' Chooses the countdown length from the load stage and the license. At first start it is 5 for
    ''' an evaluation edition, or 3 when the version is not up to date and the license is
    ''' read-write. On later calls it is 0, 2 or 4 for an evaluation with no license problem. Zero
    ''' goes straight to NagDone.
    ''' </summary>
    Friend Sub NagStart()
        If LoadState = LoadStates.Initialized AndAlso My.Globals.sy.License.Edition = Licensing.Editions.Evaluation Then
            nags = 5
        ElseIf LoadState = LoadStates.Initialized AndAlso Not My.Globals.sy.VersionIsUptodate AndAlso My.Globals.sy.License.IsReadWrite Then
            nags = 3
        ElseIf LoadState > LoadStates.Initialized AndAlso My.Globals.sy.License.Edition = Licensing.Editions.Evaluation AndAlso String.IsNullOrEmpty(My.Globals.sy.License.Status.Problem) Then
            ' Next(0, 3) returns 0, 1 or 2, so the doubled count is 0, 2 or 4. A draw of 0 shows
            ' no nag at all.
            nags = nagsRandom.Next(0, 3) * 2
        Else
            nags = 0
        End If
        ' Worked example for nags = 5: the text shows 5 at once, the first five ticks show 5, 4,
        ' 3, 2 and 1, and the sixth tick, about six seconds in, calls NagDone.
        If nags > 0 Then
            LoadState = LoadStates.Nagging
            txtNag.Text = CStr(nags)
            nagTimer.Start()
        Else
            NagDone()
        End If
    End Sub
    Private Sub NagTimer_Tick(sender As Object, e As EventArgs) Handles nagTimer.Tick
        ' The text is written before the decrement, so the displayed value lags by one and 0 is
        ' never shown.
        If nags > 0 Then
            txtNag.Text = CStr(nags)
            nags -= 1
        Else
            NagDone()
        End If
    End Sub
    ''' <summary>
    ''' Ends the nag screen, loads or activates the project, and moves to Done, whose setter picks
    ''' the start page. Focus then goes to whichever selection section is expanded.
    ''' </summary>
    Private Sub NagDone()
        If nagTimer.IsEnabled Then nagTimer.[Stop]()
        grdNag.Visibility = Visibility.Hidden
        grdVersion.Visibility = Visibility.Hidden
        ' LoadProject runs before LoadState becomes Done. The Done setter therefore sees the
        ' loaded project when it chooses between the results page and the first page.
        LoadProject()
        LoadState = LoadStates.Done
        Mouse.OverrideCursor = Nothing
        With theSelect
            If .expWkb.IsExpanded Then
                .cboWkb0.Focus()
            ElseIf .expWks.IsExpanded Then
                .datPairs.Focus()
            End If
        End With
        TT("Wpf.ProjectControl", "Loaded")
    End Sub
    ''' <summary>
    ''' Stops startup and execution work. It stops the countdown, aborts a PostLoad that has not
    ''' run, and cancels and then blocks on a queued execution. Exceptions from either step are
    ''' swallowed, so the cursor and IsWaiting are restored afterwards.
    ''' </summary>
    Public Sub WaitForDispatcherOperations()
        TT("Wpf.ProjectControl", $"Wait>> nag:{nagTimer.IsEnabled} dopLoad:{dopPostLoad IsNot Nothing} dopExec:{dopExecProject IsNot Nothing}")
        IsWaiting = True
        Dim state As Cursor = Mouse.OverrideCursor
        Mouse.OverrideCursor = Cursors.Wait
        If nagTimer.IsEnabled Then nagTimer.[Stop]()
        Try
            If dopPostLoad IsNot Nothing Then
                dopPostLoad.Abort()
                dopPostLoad = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If dopExecProject IsNot Nothing Then
                OnCancelExec(Nothing, Nothing)
                ' Wait blocks the caller until the queued Project.Execute has finished or been
                ' aborted. OnCancelExec above has only set Project.IsCancelled.
                dopExecProject.Wait()
            End If
        Catch ex As Exception
        End Try
        Mouse.OverrideCursor = state
        IsWaiting = False
    End Sub
    ''' <summary>
    ''' Ensures there is a usable active project. It loads one when there is none or the current one
    ''' is disposed, or it runs OnProjectActivate for a project activated before PostLoad
    ''' subscribed. Monitoring, scrolling and IsEnabled are switched off for the work and restored
    ''' in Finally, which also runs when the IsWaiting check returns early.
    ''' </summary>
    Private Sub LoadProject()
        Try
            If IsWaiting Then Return
            IsEnabled = False
            UI.DoEvents(True, "LoadProject")
            UI.Monitor.IsEnabled = False
            UI.Scroller.IsEnabled = False
            UI.IsProcessing = True
            If Project Is Nothing OrElse Project.IsDisposed Then
                Dorveren.Project.Load()
            ElseIf Project Is unseenProject Then
                OnProjectActivate()
            End If
            ' Cleared once handled, so a later LoadProject, for example through OnShow and
            ' NagDone, does not run the activation again for the same project.
            unseenProject = Nothing
            Project.PreventArrange = False
        Catch ex As Exception
            TT("Wpf.ProjectControl", $"LoadProject Exception:{ex.Message}")
        Finally
            UI.DoEvents(True, "LoadProject")
            UI.ArrangeWindows()
            UI.Monitor.IsEnabled = True
            UI.Scroller.IsEnabled = UI.Scroller.IsAllowed
            UI.IsProcessing = False
            IsEnabled = True
            ' Runs even after an exception in the Try block, but only for a project that reports
            ' IsValid.
            If Project IsNot Nothing AndAlso Project.IsValid Then Project.Pairs.First.Activate()
        End Try
    End Sub
    Private Sub OnShutdown(sender As Object, e As EventArgs)
        ' On Error Resume Next lets each RemoveHandler run even if an earlier line throws, so
        ' every subscription made in PostLoad is attempted.
        On Error Resume Next
        If nagTimer.IsEnabled Then nagTimer.[Stop]()
        RemoveHandler Dispatcher.ShutdownStarted, AddressOf OnShutdown
        RemoveHandler My.Globals.sy.ProjectActivate, AddressOf OnProjectActivate
        RemoveHandler My.Globals.sy.ProjectDispose, AddressOf OnProjectDispose
        RemoveHandler CultureManager.UICultureChanged, AddressOf OnUICultureChanged
        RemoveHandler SystemParameters.StaticPropertyChanged, AddressOf OnSystemPropertyChanged
    End Sub

    ''' <summary>
    ''' Bindings are split by the element that owns them. File, license and settings commands go on
    ''' this control, cancel on theResult, selection commands on theSelect, and execution and result
    ''' options on theRibbon. OnUICultureChanged walks exactly these four collections when
    ''' relabeling.
    ''' </summary>
    Private Sub InitializeCommandBindings()
        Commands.RegisterUIProvidersForNonRibbonCommands()
        With CommandBindings
            .Add(New CommandBinding(ApplicationCommands.[New], AddressOf OnNew))
            .Add(New CommandBinding(ApplicationCommands.Open, AddressOf OnOpen))
            .Add(New CommandBinding(ApplicationCommands.Save, AddressOf OnSave))
            .Add(New CommandBinding(ApplicationCommands.SaveAs, AddressOf OnSaveAs))
            .Add(New CommandBinding(Commands.License, AddressOf OnLicense))
            ' A binding without a CanExecute handler reports CanExecute as True in WPF. Of the
            ' commands added here, only Reload and Swap can be disabled.
            .Add(New CommandBinding(Commands.Reload, AddressOf OnReload, AddressOf CanReload))
            .Add(New CommandBinding(Commands.Swap, AddressOf OnSwap, AddressOf CanSwap))

            ' All three settings commands share OnSettings, which tells them apart by command
            ' name.
            .Add(New CommandBinding(Commands.SettingsSave, AddressOf OnSettings))
            .Add(New CommandBinding(Commands.SettingsLoad, AddressOf OnSettings))
            .Add(New CommandBinding(Commands.SettingsReset, AddressOf OnSettings))

        End With
        With theResult.CommandBindings
            .Add(New CommandBinding(Commands.CancelExec, AddressOf OnCancelExec))
        End With
        With theSelect.CommandBindings
            .Add(New CommandBinding(Commands.FileDialog, AddressOf OnFileDialog))
            ' The three include commands share one handler pair. Each command's Tag carries its
            ' flag, which OnMatchInclude toggles.
            .Add(New CommandBinding(Commands.MatchIncludeEmpty, AddressOf OnMatchInclude, AddressOf CanMatchInclude))
            .Add(New CommandBinding(Commands.MatchIncludeProtected, AddressOf OnMatchInclude, AddressOf CanMatchInclude))
            .Add(New CommandBinding(Commands.MatchIncludeHidden, AddressOf OnMatchInclude, AddressOf CanMatchInclude))

            ' Scope and property commands act like option groups: the handler sets the value from
            ' the Tag, and the CanExecute handler checks the command whose Tag equals it.
            .Add(New CommandBinding(Commands.MatchScopeAll, AddressOf OnMatchScope, AddressOf CanMatchScope))
            .Add(New CommandBinding(Commands.MatchScopeFirst, AddressOf OnMatchScope, AddressOf CanMatchScope))
            .Add(New CommandBinding(Commands.MatchScopeNone, AddressOf OnMatchScope, AddressOf CanMatchScope))

            .Add(New CommandBinding(Commands.MatchPropertyName, AddressOf OnMatchProperty, AddressOf CanMatchProperty))
            .Add(New CommandBinding(Commands.MatchPropertyIndex, AddressOf OnMatchProperty, AddressOf CanMatchProperty))
            .Add(New CommandBinding(Commands.MatchPropertyCodeName, AddressOf OnMatchProperty, AddressOf CanMatchProperty))

            .Add(New CommandBinding(Commands.PairAdd, AddressOf OnPairAdd, AddressOf CanPairAdd))
            .Add(New CommandBinding(Commands.PairsAdd, AddressOf OnPairsAdd, AddressOf CanPairsAdd))
            .Add(New CommandBinding(Commands.PairsClear, AddressOf OnPairsClear, AddressOf CanPairsClear))
        End With
        With theRibbon.CommandBindings
            ' OnExecute tells these apart by Tag. A tagged command only sets Project.ExecuteScope;
            ' an untagged one starts a run.
            .Add(New CommandBinding(Commands.ExecuteStart, AddressOf OnExecute, AddressOf CanExecute))
            .Add(New CommandBinding(Commands.ExecuteRefresh, AddressOf OnExecute, AddressOf CanExecute))
            .Add(New CommandBinding(Commands.ExecuteScopeAll, AddressOf OnExecute, AddressOf CanExecute))
            .Add(New CommandBinding(Commands.ExecuteScopeActive, AddressOf OnExecute, AddressOf CanExecute))

            .Add(New CommandBinding(Commands.ArrangeWindowsDefault, AddressOf OnArrange))
            .Add(New CommandBinding(Commands.ArrangeWindowsHorizontal, AddressOf OnArrange))
            .Add(New CommandBinding(Commands.ArrangeWindowsVertical, AddressOf OnArrange))

            .Add(New CommandBinding(Commands.DockLeft, AddressOf OnDock))
            .Add(New CommandBinding(Commands.DockFloat, AddressOf OnDock))
            .Add(New CommandBinding(Commands.DockRight, AddressOf OnDock))

            ' In each group below, the popup, execute and option commands share one handler pair.
            ' Tagged commands toggle or set an option; untagged ones, such as the execute
            ' commands, run the step.
            .Add(New CommandBinding(Commands.ContentPopup, AddressOf OnContents, AddressOf CanContents))
            .Add(New CommandBinding(Commands.ContentComments, AddressOf OnContents, AddressOf CanContents))
            .Add(New CommandBinding(Commands.ContentNames, AddressOf OnContents, AddressOf CanContents))

            .Add(New CommandBinding(Commands.FormatsPopup, AddressOf OnFormats, AddressOf CanFormats))
            .Add(New CommandBinding(Commands.FormatsExecute, AddressOf OnFormats, AddressOf CanFormats))
            .Add(New CommandBinding(Commands.FormatsEnabled, AddressOf OnFormats, AddressOf CanFormats))
            .Add(New CommandBinding(Commands.FormatsAlignment, AddressOf OnFormats, AddressOf CanFormats))
            .Add(New CommandBinding(Commands.FormatsNumber, AddressOf OnFormats, AddressOf CanFormats))
            .Add(New CommandBinding(Commands.FormatsFont, AddressOf OnFormats, AddressOf CanFormats))
            .Add(New CommandBinding(Commands.FormatsBorder, AddressOf OnFormats, AddressOf CanFormats))
            .Add(New CommandBinding(Commands.FormatsPattern, AddressOf OnFormats, AddressOf CanFormats))
            .Add(New CommandBinding(Commands.FormatsProtection, AddressOf OnFormats, AddressOf CanFormats))

            .Add(New CommandBinding(Commands.FilterPopup, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterExecute, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterEnabled, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterStringCase, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterStringSpace, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterDatatype, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterConstants, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterFormulas, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterHiddenCols, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterHiddenRows, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterSameValues, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterDiffValues, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterRelativeTolerance, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterTolerance, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterSyntaxLike, AddressOf OnFilter, AddressOf CanFilter))
            .Add(New CommandBinding(Commands.FilterSyntaxRegEx, AddressOf OnFilter, AddressOf CanFilter))

            .Add(New CommandBinding(Commands.ReportPopup, AddressOf OnReport, AddressOf CanReport))
            .Add(New CommandBinding(Commands.ReportExecute, AddressOf OnReport, AddressOf CanReport))
            .Add(New CommandBinding(Commands.ReportNone, AddressOf OnReport, AddressOf CanReport))
            .Add(New CommandBinding(Commands.ReportStandard, AddressOf OnReport, AddressOf CanReport))
            .Add(New CommandBinding(Commands.ReportHyperlinks, AddressOf OnReport, AddressOf CanReport))
            .Add(New CommandBinding(Commands.ReportXmlOnly, AddressOf OnReport, AddressOf CanReport))
            .Add(New CommandBinding(Commands.ReportXmlWorkbook, AddressOf OnReport, AddressOf CanReport))

            .Add(New CommandBinding(Commands.HighlightPopup, AddressOf OnHighlight, AddressOf CanHighlight))
            .Add(New CommandBinding(Commands.HighlightExecute, AddressOf OnHighlight, AddressOf CanHighlight))
            .Add(New CommandBinding(Commands.HighlightNone, AddressOf OnHighlight, AddressOf CanHighlight))
            .Add(New CommandBinding(Commands.HighlightUndo, AddressOf OnHighlight, AddressOf CanHighlight))
            .Add(New CommandBinding(Commands.HighlightStandard, AddressOf OnHighlight, AddressOf CanHighlight))
            .Add(New CommandBinding(Commands.HighlightWithReset, AddressOf OnHighlight, AddressOf CanHighlight))

            .Add(New CommandBinding(Commands.OutlinePopup, AddressOf OnOutline, AddressOf CanOutline))
            .Add(New CommandBinding(Commands.OutlineExecute, AddressOf OnOutline, AddressOf CanOutline))
            .Add(New CommandBinding(Commands.OutlineEnabled, AddressOf OnOutline, AddressOf CanOutline))
            .Add(New CommandBinding(Commands.OutlineMissingCols, AddressOf OnOutline, AddressOf CanOutline))
            .Add(New CommandBinding(Commands.OutlineMissingRows, AddressOf OnOutline, AddressOf CanOutline))
            .Add(New CommandBinding(Commands.OutlineDuplicateRows, AddressOf OnOutline, AddressOf CanOutline))
            .Add(New CommandBinding(Commands.OutlineDifferentRows, AddressOf OnOutline, AddressOf CanOutline))
            .Add(New CommandBinding(Commands.OutlineIdenticalRows, AddressOf OnOutline, AddressOf CanOutline))

        End With
    End Sub
    ' https://learn.microsoft.com/en-us/windows/win32/menurc/wm-helphittest
    ' https://learn.microsoft.com/en-us/windows/win32/menurc/wm-help
    Public Sub InitializeHelpTopics()
        ' Topic ids are plain strings attached per element, and several elements share one, such
        ' as the worksheet expander and the pairs grid.
        HelpProvider.SetHelpTopic(Me, "2000")
        HelpProvider.SetHelpTopic(tabSelect, "2000")
        HelpProvider.SetHelpTopic(tabResult, "3000")

        HelpProvider.SetHelpTopic(theSelect, "2000")
        HelpProvider.SetHelpTopic(theSelect.expWkb, "2100")
        HelpProvider.SetHelpTopic(theSelect.expWks, "2200")
        HelpProvider.SetHelpTopic(theSelect.expProtect, "2250")
        HelpProvider.SetHelpTopic(theSelect.datPairs, "2200")
        HelpProvider.SetHelpTopic(theSelect.grdWks, "2210")
        HelpProvider.SetHelpTopic(theSelect.selectDetail.gridRG, "2220")
        HelpProvider.SetHelpTopic(theSelect.selectDetail.gridDB, "2230")
        HelpProvider.SetHelpTopic(theSelect.selectDetail.gridWS, "2240")

        HelpProvider.SetHelpTopic(theResult, "3000")
        HelpProvider.SetHelpTopic(theResult.dgCounts, "3100")
        HelpProvider.SetHelpTopic(theResult.dgDetail, "3200")
        HelpProvider.SetHelpTopic(theResult.ToolBarDiff, "3200")
        HelpProvider.SetHelpTopic(theResult.ToolBarMiss, "3200")

        HelpProvider.SetHelpTopic(theRibbon.ribbonRoot, "2000")
        HelpProvider.SetHelpTopic(theRibbon.ribbonTabSelect, "2300")
        HelpProvider.SetHelpTopic(theRibbon.ribbonTabResults, "3300")
        HelpProvider.SetHelpTopic(theRibbon.ribbonBackstage, "4000")
        HelpProvider.SetHelpTopic(theRibbon.backstageTabRecent, "4100")
        HelpProvider.SetHelpTopic(theRibbon.backstageTabSettings, "4200")
        HelpProvider.SetHelpTopic(theRibbon.backstageTabSystem, "4300")
        HelpProvider.SetHelpTopic(theRibbon.backstageFocusRecent, "4100")
        HelpProvider.SetHelpTopic(theRibbon.backstageFocusSettings, "4200")
        HelpProvider.SetHelpTopic(theRibbon.backstageFocusSystem, "4300")

    End Sub

    Public ReadOnly Property Project As Project
        Get
            ' Read through DataContext, which the constructor sets to My.Globals.sy. A DataContext
            ' of Nothing makes the property return Nothing through the ?. operator.
            Return CType(DataContext, Dorveren.Application)?.ActiveProject
        End Get
    End Property

    ''' <summary>
    ''' Setting the state drives the visible page. Nagging shows the nag grid on the splash tab with
    ''' the ribbon hidden. Done hides the nag grid and opens the results page when the project has
    ''' pairs and IsMapped is true, otherwise the first page. Constructed and Initialized change
    ''' nothing visible.
    ''' </summary>
    Public Property LoadState As LoadStates
        Get
            Return _LoadState
        End Get
        Set(value As LoadStates)
            _LoadState = value
            Select Case value
                Case LoadStates.Nagging
                    theRibbon.Visibility = Visibility.Collapsed
                    grdNag.Visibility = Visibility.Visible
                    tabSplash.IsSelected = True
                    If Not IsEnabled Then IsEnabled = True
                Case LoadStates.Done
                    grdNag.Visibility = Visibility.Hidden
                    If Not IsEnabled Then IsEnabled = True
                    If (Project IsNot Nothing) AndAlso Not Project.IsDisposed AndAlso (Project.Pairs.Count > 0) Then
                        If Project.IsMapped Then
                            GotoResultsPage()
                        Else
                            GoToFirstPage()
                        End If
                    Else
                        GoToFirstPage()
                    End If
            End Select
        End Set
    End Property
    Private Sub OnSystemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Re-applies the popup alignment override whenever the system reports that the setting it
        ' overrides has changed.
        If e.PropertyName = NameOf(SystemParameters.MenuDropAlignment) Then EnsureStandardPopupAlignment()
    End Sub
    Private Sub OnUICultureChanged(sender As Object, e As EventArgs)
        ' Japanese gets its own font face at 10.667 device-independent pixels, which is 8 points
        ' at 96 per inch (8 × 96 / 72 = 10.667). Other languages use 12, which is 9 points.
        If My.Application.UICulture.TwoLetterISOLanguageName = "ja" Then
            FontFamily = New FontFamily("Meiryo UI")
            FontSize = 10.667
        Else
            FontFamily = New FontFamily("Segoe UI")
            FontSize = 12
        End If
        ' The ribbon is given the same face and size explicitly.
        theRibbon.FontFamily = FontFamily
        theRibbon.FontSize = FontSize
        ' The first two names receive empty strings, and the next four receive localized texts
        ' from My.Resources.
        SR.SetCustomString(SRName.RibbonBackstageNewTag.ToString, "")
        SR.SetCustomString(SRName.RibbonBackstageSaveAsTabDescriptionText.ToString, "")
        SR.SetCustomString(SRName.RibbonMenuToggleExpand.ToString, My.Resources.RibbonMenuToggleExpand)
        SR.SetCustomString(SRName.RibbonMenuToggleCollapse.ToString, My.Resources.RibbonMenuToggleCollapse)
        SR.SetCustomString(SRName.RibbonApplicationRecentPin.ToString, My.Resources.RibbonApplicationRecentPin)
        SR.SetCustomString(SRName.RibbonApplicationRecentUnpin.ToString, My.Resources.RibbonApplicationRecentUnpin)
        ' The resource set for the current UI culture supplies the labels, and
        ' dicCommandsResourceIDs maps a command name to its resource key. A RibbonCommand whose
        ' Name is in the dictionary gets Label = resSet.GetString(key); commands not listed keep
        ' their label.
        Dim resSet As ResourceSet = My.Resources.ResourceManager.GetResourceSet(Globalization.CultureInfo.CurrentUICulture, True, True)
        Dim dic As Dictionary(Of String, String) = Commands.dicCommandsResourceIDs
        Dim resKey As String = Nothing
        For Each uie As UIElement In {Me, theRibbon, theSelect, theResult}
            For Each cb As CommandBinding In uie.CommandBindings
                Dim rc As RibbonCommand = TryCast(cb.Command, RibbonCommand)
                If rc IsNot Nothing AndAlso dic.TryGetValue(rc.Name, resKey) Then rc.Label = resSet.GetString(resKey)
            Next
        Next
        ' Commands reached through dicCommandsUIProvider are relabeled through their UI providers,
        ' using the same name-to-key lookup.
        For Each kvp As KeyValuePair(Of String, RibbonCommandUIProvider) In Commands.dicCommandsUIProvider
            If dic.TryGetValue(kvp.Key, resKey) Then kvp.Value.Label = resSet.GetString(resKey)
        Next
    End Sub
    ''' <summary>
    ''' Writes the chosen dock position to My.MySettings. Nothing else in this handler acts on it.
    ''' </summary>
    Private Sub OnDock(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        Dim vt As Object = rc.Tag
        Select Case True
            Case rc Is Commands.DockLeft
                My.MySettings.Default.FormDockPosition = Office.Core.MsoCTPDockPosition.msoCTPDockPositionLeft
            Case rc Is Commands.DockFloat
                My.MySettings.Default.FormDockPosition = Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating
            Case rc Is Commands.DockRight
                My.MySettings.Default.FormDockPosition = Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
        End Select
    End Sub
    ''' <summary>
    ''' Updates the arrange style setting, and arranges the windows right away when
    ''' My.Globals.xl.IsMDI is true. The default command reuses the Tag that the else branch copies
    ''' into it from the last explicit choice.
    ''' </summary>
    Private Sub OnArrange(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        If Project IsNot Nothing Then Project.PreventArrange = False
        If e.Command Is Commands.ArrangeWindowsDefault Then
            ' The intermediate -1 means the following assignment is a change of value, even when
            ' the Tag equals the stored style.
            My.MySettings.Default.ArrangeStyle = CType(-1, Excel.XlArrangeStyle)
            My.MySettings.Default.ArrangeStyle = CType(rc.Tag, Excel.XlArrangeStyle)
        Else
            ' Only a different style updates the default command's Tag, the setting and the
            ' button's small image. Horizontal picks one image resource, and every other style
            ' picks the other.
            If Commands.ArrangeWindowsDefault.Tag <> rc.Tag Then
                Commands.ArrangeWindowsDefault.Tag = rc.Tag
                My.MySettings.Default.ArrangeStyle = CType(rc.Tag, Excel.XlArrangeStyle)
                With theRibbon
                    Select Case My.MySettings.Default.ArrangeStyle
                        Case Excel.XlArrangeStyle.xlArrangeStyleHorizontal
                            .btnArrange.ImageSourceSmall = CType(.Resources("drw_pane_horzTB"), ImageSource)
                        Case Else
                            .btnArrange.ImageSourceSmall = CType(.Resources("drw_pane_vertTB"), ImageSource)
                    End Select
                End With
            End If
        End If
        If My.Globals.xl.IsMDI Then UI.ArrangeWindows()
        e.Handled = True
    End Sub
    Private Sub OnSettings(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' When IsReady is false, the command is ignored and the event is left unhandled.
        If IsReady Then
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            Select Case rc.Name
                Case Commands.SettingsLoad.Name
                    Project.Settings.Load(Nothing)
                Case Commands.SettingsSave.Name
                    Project.Settings.Save()
                Case Commands.SettingsReset.Name
                    Project.Settings.Reset()
            End Select
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Adds one pair from the two worksheet combo boxes. A missing choice moves focus to the empty
    ''' box instead, and a failed Add only beeps.
    ''' </summary>
    Private Sub OnPairAdd(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If theSelect.cboWks0.SelectedIndex = -1 Then
            theSelect.cboWks0.Focus()
        ElseIf theSelect.cboWks1.SelectedIndex = -1 Then
            theSelect.cboWks1.Focus()
        Else
            My.Globals.Status(Nothing, Nothing, -1, -1)
            Try
                Project.Pairs.Add(CStr(theSelect.cboWks0.SelectedValue), CStr(theSelect.cboWks1.SelectedValue), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Catch ex As Exception
                Beep()
            End Try
            theSelect.grdWksPaired.Focus()
        End If
        e.Handled = True
    End Sub
    Private Sub CanPairAdd(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            ' SelectedIndex is -1 when a box has no selection, so both boxes must have one.
            e.CanExecute = theSelect.cboWks0.SelectedIndex > -1 AndAlso theSelect.cboWks1.SelectedIndex > -1
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' A None scope is switched to All just for the AddMatched call and then restored. Matching
    ''' thus runs with All while the stored setting stays None.
    ''' </summary>
    Private Sub OnPairsAdd(sender As Object, e As Input.ExecutedRoutedEventArgs)
        With Project
            Dim ms As MatchScope = .Pairs.MatchScope
            If ms = MatchScope.None Then .Pairs.MatchScope = MatchScope.All
            .Pairs.AddMatched()
            If .Pairs.MatchScope <> ms Then .Pairs.MatchScope = ms
            If .Pairs.Count <> 0 Then theSelect.datPairs.Focus()
        End With
        e.Handled = True
    End Sub
    Private Sub CanPairsAdd(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            ' Requires valid files that are not IsMono. The button's image follows the scope:
            ' First shows the PairAdd image, and any other scope shows the PairsAdd image. The
            ' IsNot checks skip re-assigning an image that is already set.
            e.CanExecute = Project.Files.IsValid AndAlso Not Project.Files.IsMono
            Dim rcb As RibbonControls.Button = TryCast(e.OriginalSource, RibbonControls.Button)
            If Not rcb Is Nothing Then
                Select Case Project.Pairs.MatchScope
                    Case MatchScope.First
                        If rcb.ImageSourceSmall IsNot Commands.PairAdd.ImageSourceSmall Then
                            rcb.ImageSourceSmall = Commands.PairAdd.ImageSourceSmall
                        End If
                    Case Else
                        If rcb.ImageSourceSmall IsNot Commands.PairsAdd.ImageSourceSmall Then
                            rcb.ImageSourceSmall = Commands.PairsAdd.ImageSourceSmall
                        End If
                End Select
            End If
            e.Handled = True
        End If
    End Sub
    Private Sub OnPairsClear(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Project.Pairs.Clear(False)
        e.Handled = True
    End Sub
    Private Sub CanPairsClear(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            ' A checkable parameter is marked handled but its check state is left alone. The
            ' command is enabled only with valid files and at least one pair.
            Dim rc As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            If rc IsNot Nothing Then rc.Handled = True
            e.CanExecute = Project IsNot Nothing AndAlso Project.Files.IsValid AndAlso (Project.Pairs.Count > 0)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Friend and tolerant of e = Nothing, so other code in the assembly can call it directly to
    ''' create a new project and return to the first page.
    ''' </summary>
    Friend Sub OnNew(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dorveren.Project.Create()
        UI.ArrangeWindows()
        GoToFirstPage()
        If e IsNot Nothing Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Takes the path from a recent-document reference when one is passed, otherwise from a file
    ''' dialog. It then disposes the current project and opens the file, falling back to a new empty
    ''' Project when opening yields Nothing. The control is disabled during the switch.
    ''' </summary>
    Private Sub OnOpen(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim file As String = String.Empty
        If TypeOf e.Parameter Is DocumentReference Then
            Try
                file = CType(e.Parameter, DocumentReference).Location.LocalPath
            Catch ex As Exception
            End Try
        End If
        If String.IsNullOrEmpty(file) Then
            Dim ofd As Microsoft.Win32.OpenFileDialog
            Dim fname As String = String.Empty
            Dim ok As Boolean
            Try
                ' A stored folder that is blank or no longer exists is replaced by an empty
                ' string. A folder that no longer exists is also cleared in the settings.
                fname = My.MySettings.Default.ProjectFolder
                If String.IsNullOrWhiteSpace(fname) Then
                    fname = String.Empty
                ElseIf Not IO.Directory.Exists(fname) Then
                    fname = String.Empty
                    My.MySettings.Default.ProjectFolder = fname
                End If
            Catch ex As Exception
            End Try
            ofd = New Microsoft.Win32.OpenFileDialog()
            Try
                ofd.DefaultExt = "xml"
                ofd.Filter = My.Resources.ProjectDialog_Filter
                ofd.InitialDirectory = fname
                ok = (ofd.ShowDialog).Value
            Catch ex As IO.IOException
                fname = String.Empty
                ofd.InitialDirectory = fname
                My.MySettings.Default.ProjectFolder = fname
                ok = (ofd.ShowDialog).Value
            Finally
                ' The folder of the chosen file is remembered for the next dialog.
                If ok Then
                    file = ofd.FileName
                    My.MySettings.Default.ProjectFolder = IO.Path.GetDirectoryName(file)
                End If
            End Try
        End If
        If Not String.IsNullOrEmpty(file) Then
            ' The source workbook is taken before Dispose, so its first window can be activated
            ' after the project is gone.
            Dim xlws As Excel.Workbook = Project?.Workbook(SideID.src)
            Project?.Dispose()
            If Not xlws.IsNada Then xlws.Windows.Item(1).Activate()
            GoToFirstPage()
            UI.IsProcessing = True
            UI.Scroller.IsEnabled = False
            UI.Monitor.IsEnabled = False
            IsEnabled = False
            Dim p As Project = Nothing
            Dim msg As String = String.Empty
            Try
                p = Dorveren.Project.Open(file, msg)
            Catch ex As Exception
                UI.Msg(ex.Message, UI.Owner.Excel, MessageBoxImage.Hand, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
            End Try
            ' A failed open still leaves a new Project to activate, so the steps below have a
            ' project to work with.
            If p Is Nothing Then p = New Project
            Try
                ' PreventArrange is raised while the project becomes active and the target window
                ' is activated, then lowered. UI.ArrangeWindows follows once the control is
                ' re-enabled.
                p.PreventArrange = True
                My.Globals.sy.ActiveProject = p
                If p.Window(SideID.tgt) IsNot Nothing Then p.Window(SideID.tgt).Activate()
                p.PreventArrange = False
            Catch ex As Exception

            End Try
            IsEnabled = True
            UI.ArrangeWindows()
            UI.IsProcessing = False
            ' Monitoring resumes only when the opened project's files are valid.
            UI.Monitor.IsEnabled = p.Files.IsValid
            UI.Scroller.IsEnabled = UI.Scroller.IsAllowed
            GoToFirstPage()
            ' A non-empty msg from Project.Open is shown as a message. Pair activation and the
            ' recent-list update happen only when it is empty.
            If String.IsNullOrEmpty(msg) Then
                Try
                    If p.Pairs.Count <> 0 Then p.Pairs.First.Activate()
                    ' A path no longer than the project name is not added to the recent list.
                    If Not String.IsNullOrEmpty(p.Path) AndAlso (p.Path.Length > p.Name.Length) Then
                        theRibbon._recentDocManager.NotifyDocumentOpened(New Uri(p.Path))
                    End If
                Catch ex As Exception

                End Try
            Else
                UI.Msg(msg, UI.Owner.Excel, MessageBoxImage.Hand, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
            End If
            e.Handled = True
        End If
    End Sub
    Private Sub OnSave(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Saves under the current path, and adds that path to the recent list only when it is not
        ' listed yet.
        Project.Save(Project.Path)
        If Not String.IsNullOrEmpty(Project.Path) AndAlso theRibbon._recentDocManager.GetDocumentReference(New Uri(Project.Path)) Is Nothing Then
            theRibbon._recentDocManager.NotifyDocumentOpened(New Uri(Project.Path))
        End If
        e.Handled = True
    End Sub
    Private Sub OnSaveAs(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Unlike OnSave, an empty path is passed to Project.Save. The resulting Project.Path is
        ' added to the recent list when it is new.
        Project.Save(String.Empty)
        If Not String.IsNullOrEmpty(Project.Path) AndAlso theRibbon._recentDocManager.GetDocumentReference(New Uri(Project.Path)) Is Nothing Then
            theRibbon._recentDocManager.NotifyDocumentOpened(New Uri(Project.Path))
        End If
        e.Handled = True
    End Sub
    Private Sub OnReload(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Returns to the first page before reloading. Monitoring, scrolling and arranging are
        ' restored only when Reload returns True, while IsProcessing is cleared either way.
        UI.IsProcessing = True
        GoToFirstPage()
        If Project.Reload() Then
            UI.DoEvents(False, "OnReload")
            UI.Monitor.IsEnabled = True
            UI.Scroller.IsEnabled = UI.Scroller.IsAllowed
            Project.PreventArrange = False
            UI.ArrangeWindows()
        End If
        UI.IsProcessing = False
        e.Handled = True
    End Sub
    Private Sub CanReload(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            e.CanExecute = IsLoaded AndAlso Not (Project Is Nothing) AndAlso Project.Files.IsValid
            e.Handled = True
        End If
    End Sub
    Private Sub OnSwap(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Same sequence as OnReload, built around the shared Dorveren.Project.Swap instead.
        UI.IsProcessing = True
        GoToFirstPage()
        If Dorveren.Project.Swap() Then
            UI.DoEvents(False, "OnSwap")
            UI.Monitor.IsEnabled = True
            UI.Scroller.IsEnabled = UI.Scroller.IsAllowed
            Project.PreventArrange = False
            UI.ArrangeWindows()
        End If
        UI.IsProcessing = False
        e.Handled = True
    End Sub
    Private Sub CanSwap(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            e.CanExecute = IsLoaded
            e.Handled = True
        End If
    End Sub
    Private Sub OnLicense(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Shows the license dialog modally, then calls UI.Focus.
        Dim lc As New LicenseWindow()
        lc.ShowDialog()
        UI.Focus()
        e.Handled = True
    End Sub
    Private Sub OnUpgrade(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim psi As ProcessStartInfo
        ' My.Globals.sy.UILanguage "de" gets its own purchase address; every other language gets
        ' the default one.
        Select Case My.Globals.sy.UILanguage
            Case "de"
                psi = New ProcessStartInfo("https://www.vendor-de.example/kaufen")
            Case Else
                psi = New ProcessStartInfo("https://www.vendor.example/purchase")
        End Select
        Process.Start(psi)
        e.Handled = True
    End Sub
    Private Sub OnUpdate(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' The restart notice is shown before the download page for the UI language is opened.
        UI.Msg(My.Resources.Dialog_UpdateRestart, UI.Owner.Project, MessageBoxImage.Hand, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
        Dim psi As ProcessStartInfo
        Select Case My.Globals.sy.UILanguage
            Case "de"
                psi = New ProcessStartInfo("https://www.vendor-de.example/download")
            Case Else
                psi = New ProcessStartInfo("https://www.vendor.example/scripts/download11.php")
        End Select
        Process.Start(psi)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Lets the user pick a workbook for the side given in e.Parameter, assigns it to that side's
    ''' project file, and selects the matching list item in the side's combo box. A file that yields
    ''' no Workbook shows its errMessage and returns before e.Handled is set.
    ''' </summary>
    Private Sub OnFileDialog(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim xlws As Excel.Workbook = Nothing
        Dim fname As String = Nothing
        Try
            With My.Globals.xl.FileDialog(Office.Core.MsoFileDialogType.msoFileDialogOpen)
                .AllowMultiSelect = False
                ' Show returns non-zero when the user confirmed. Only the first selected item is
                ' read.
                If .Show() <> 0 Then fname = CStr(.SelectedItems.Cast(Of Object)()(0))
                UI.DoEvents(False, "OnFileDialog")
            End With
            If Not fname Is Nothing Then
                With Project.Files.File(CType(e.Parameter, SideID))
                    .Name = fname
                    If .Workbook Is Nothing Then
                        UI.Msg($"Error:{vbLf}{.errMessage}", UI.Owner.Excel, MessageBoxImage.Hand, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
                        Return
                    Else
                        xlws = .Workbook
                        Dim sfname As String = ""
                        ' Find looks up the list item for the file name and workbook. A Nothing
                        ' result is traced and still assigned, and assigning Nothing to
                        ' SelectedItem clears that combo's selection.
                        Dim wti As WorkbookListItem = WorkbookListManager.Find(fname, xlws, sfname)
                        If wti Is Nothing Then TT("Wpf.ProjectControl", $"OnFileOpen.Select ex:{wti IsNot Nothing} {sfname}{vbLf}wkb:{xlws.FullName}{vbLf}str:{fname}")
                        Select Case e.Parameter
                            Case SideID.src
                                theSelect.cboWkb0.SelectedItem = wti
                            Case SideID.tgt
                                theSelect.cboWkb1.SelectedItem = wti
                        End Select
                    End If
                End With
            End If
        Catch ex As Exception
            TT("Wpf.ProjectControl", $"OnFileDialog Exception:{ex.Message}")
            UI.Msg(ex.Message, UI.Owner.Excel, MessageBoxImage.Hand, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
        End Try
        e.Handled = True
    End Sub

    Private Sub OnContents(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        ' Toggles the command's flag with Xor. For example, Contents = A Or B with a Tag of B
        ' becomes A, and toggling B again gives A Or B.
        If Project IsNot Nothing AndAlso rc IsNot Nothing AndAlso rc.Tag IsNot Nothing Then Project.Settings.Contents = CType(Project.Settings.Contents Xor rc.Tag, ContentFlag)
        e.Handled = True
    End Sub
    Private Sub CanContents(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            e.CanExecute = True
            e.Handled = True
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            ' A toggle item is checked when the current Contents has its Tag flag. Untagged
            ' commands such as ContentPopup are enabled but not checked.
            If rcp IsNot Nothing AndAlso rc IsNot Nothing AndAlso rc.Tag IsNot Nothing Then
                rcp.Handled = True
                rcp.IsChecked = Project.Settings.Contents.HasFlag(rc.Tag)
            End If
        End If
    End Sub
    Private Sub OnFormats(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        If Project IsNot Nothing Then
            ' Same Xor toggle as OnContents, applied to the Formats flags.
            If rc?.Tag IsNot Nothing Then Project.Settings.Formats = CType(Project.Settings.Formats Xor rc.Tag, FormatFlag)
        End If
        e.Handled = True
    End Sub
    Private Sub CanFormats(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            e.CanExecute = True
            e.Handled = True
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            ' A formats option is checked when the current Formats has its Tag flag.
            If rcp IsNot Nothing Then
                If rc?.Tag IsNot Nothing Then
                    rcp.Handled = True
                    rcp.IsChecked = Project.Settings.Formats.HasFlag(rc.Tag)
                End If
            End If
        End If
    End Sub
    Private Sub OnFilter(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim ctl As Object = e.Parameter
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        ' A tagged command toggles its filter flag. The untagged FilterExecute re-applies the
        ' filters to a valid project and restores the counts grid position.
        e.Handled = True
        If Project IsNot Nothing Then
            If rc IsNot Nothing Then
                If rc.Tag IsNot Nothing Then
                    Project.Settings.Filters = CType(Project.Settings.Filters Xor rc.Tag, FilterFlag)
                ElseIf Project.IsValid AndAlso (rc Is Commands.FilterExecute) Then
                    UI.HideOverlay(SideID.none)
                    With theResult
                        ' DataGridCellInfo is a structure. With no selected cell, FirstOrDefault
                        ' returns an empty value whose Item is Nothing, which leads to
                        ' SelectActiveResult instead of scrolling.
                        Dim selcell As Object = .dgCounts.SelectedCells.FirstOrDefault().Item
                        Project.DoFilter()
                        ' SetProgress(0) restores the detail view, the ribbon and the taskbar
                        ' after filtering.
                        SetProgress(0)
                        .UpdateLayoutGridCounts()
                        If selcell Is Nothing Then
                            .SelectActiveResult()
                        Else
                            .dgCounts.ScrollIntoView(selcell)
                        End If
                        .DetailsSelectAndScroll()
                    End With
                End If
            End If
        End If
    End Sub
    Private Sub CanFilter(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            e.CanExecute = True
            e.Handled = True
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            ' A filter option is checked when the current Filters has its Tag flag.
            If rcp IsNot Nothing AndAlso rc IsNot Nothing AndAlso rc.Tag IsNot Nothing Then
                rcp.Handled = True
                rcp.IsChecked = Project.Settings.Filters.HasFlag(rc.Tag)
            End If
        End If
    End Sub
    Private Sub OnMatchInclude(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If IsReady Then
            Dim ctl As Object = e.Parameter
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            If rc IsNot Nothing Then
                ' Toggles one include flag from the command's Tag, and only while IsReady.
                Project.Pairs.MatchInclude = CType(Project.Pairs.MatchInclude Xor rc.Tag, MatchIncludeFlag)
                e.Handled = True
            End If
        End If
    End Sub
    Private Sub CanMatchInclude(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            e.CanExecute = True
            e.Handled = True
            If rcp IsNot Nothing AndAlso rc?.Tag IsNot Nothing Then
                rcp.IsChecked = Project.Pairs.MatchInclude.HasFlag(rc.Tag)
                rcp.Handled = True
            End If
        End If
    End Sub
    Private Sub OnMatchProperty(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        ' Sets MatchProperty to the command's Tag. Without a checkable parameter nothing is set
        ' and the event stays unhandled.
        If Project IsNot Nothing AndAlso rcp IsNot Nothing AndAlso rc IsNot Nothing Then
            Project.Pairs.MatchProperty = CType(rc.Tag, MatchProperty)
            e.Handled = True
        End If
    End Sub
    Private Sub CanMatchProperty(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            e.CanExecute = True
            e.Handled = True
            If rcp IsNot Nothing AndAlso rc IsNot Nothing Then
                ' Only the command whose Tag equals the current property is checked, which gives
                ' radio-button behaviour across the three property commands.
                rcp.IsChecked = Project.Pairs.MatchProperty = rc.Tag
                rcp.Handled = True
            End If
        End If
    End Sub
    Private Sub OnMatchScope(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If IsReady Then
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            If rcp IsNot Nothing AndAlso rc IsNot Nothing Then
                ' Same option-group handling as OnMatchProperty, applied to MatchScope and gated
                ' by IsReady.
                Project.Pairs.MatchScope = CType(rc.Tag, MatchScope)
                e.Handled = True
            End If
        End If
    End Sub
    Private Sub CanMatchScope(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            e.CanExecute = True
            e.Handled = True
            If rcp IsNot Nothing AndAlso rc IsNot Nothing Then
                rcp.IsChecked = Project.Pairs.MatchScope = rc.Tag
                rcp.Handled = True
            End If
        End If
    End Sub
    Private Sub OnExecute(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        Dim ctl As Object = e.Parameter
        ' Tagged scope commands only store ExecuteScope. Start and Refresh save the current scope,
        ' subscribe OnProjectExec, reset its change tracking and run. Example: with scope Active,
        ' Start runs All and ExecProject_Completed sets Active again.
        If rc.Tag IsNot Nothing Then
            Project.ExecuteScope = CType(rc.Tag, ExecuteScope)
        Else
            scope = Project.ExecuteScope
            AddHandler Project.ExecProgress, AddressOf OnProjectExec
            ' After this reset, the first Link, CompareContent or CompareFormats event for any
            ' pair counts as new.
            execPair = Nothing
            execStage = ExecuteStage.Complete
            If rc Is Commands.ExecuteStart Then
                Project.ExecuteScope = ExecuteScope.All
                Project_Execute(True)
            Else
                Project_Execute()
            End If
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Last pair and stage handled by OnProjectExec. Repeated events for the same pair and stage
    ''' are ignored.
    ''' </summary>
    Private execPair As Pair
    Private execStage As ExecuteStage
    ''' <summary>
    ''' Moves the results selection as execution advances. Each new pair or stage from Link to
    ''' CompareFormats selects the matching result type for that pair. The first Report, Highlight,
    ''' Outline or Complete event selects the first pair's MissingWks row and unsubscribes, so later
    ''' events are ignored until the next OnExecute.
    ''' </summary>
    Private Sub OnProjectExec(p As Pair, stage As ExecuteStage, done As Double)
        If p IsNot execPair OrElse stage <> execStage Then
            Select Case stage
                Case ExecuteStage.Link
                    theResult.ProgressSelect(p, ResultType.MissingRow)
                    execPair = p
                    execStage = stage
                Case ExecuteStage.CompareContent
                    theResult.ProgressSelect(p, ResultType.DifferentValue)
                    execPair = p
                    execStage = stage
                Case ExecuteStage.CompareFormats
                    theResult.ProgressSelect(p, ResultType.DifferentFormat)
                    execPair = p
                    execStage = stage
                Case ExecuteStage.Report, ExecuteStage.Highlight, ExecuteStage.Outline, ExecuteStage.Complete
                    theResult.ProgressSelect(Project.Pairs.First, ResultType.MissingWks)
                    RemoveHandler Project.ExecProgress, AddressOf OnProjectExec
            End Select
        End If
    End Sub
    Private Sub CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            ' With no project the answer is False, but the event stays unhandled.
            If Project Is Nothing Then
                e.CanExecute = False
            Else
                ' Scope commands are checked when their Tag equals Project.ExecuteScope. Every
                ' execute command needs a valid project.
                If rc.Tag IsNot Nothing AndAlso rcp IsNot Nothing Then
                    rcp.IsChecked = Project.ExecuteScope = rc.Tag
                    rcp.Handled = True
                End If
                e.CanExecute = Project.IsValid
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' True while DoReport runs. CanReport then leaves the event unhandled, so the report commands
    ''' are not enabled from this control during the run.
    ''' </summary>
    Private IsReporting As Boolean
    Private Sub OnReport(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        ' A tagged command selects the report type. The report runs only when e.Source is a ribbon
        ' SplitButton; other sources only change the setting.
        If rc.Tag IsNot Nothing Then Project.Settings.Report = CType(rc.Tag, ReportType)
        If Project.IsValid AndAlso TypeOf e.Source Is RibbonControls.SplitButton Then
            IsReporting = True
            Try
                Project.DoReport()
            Finally
                IsReporting = False
            End Try
            My.Globals.Status(Nothing, Nothing, -1, -1)
            UI.Focus()
        End If
        e.Handled = True
    End Sub
    Private Sub CanReport(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady AndAlso Not IsReporting Then
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            e.CanExecute = True
            e.Handled = True
            If rcp IsNot Nothing Then
                ' The item whose Tag equals the current report type is checked, and untagged items
                ' are never checked.
                rcp.IsChecked = rc.Tag IsNot Nothing AndAlso Project.Settings.Report = rc.Tag
                rcp.Handled = True
            End If
        End If
    End Sub
    Private Sub OnHighlight(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        ' Same pattern as OnReport, but the highlight runs in progress mode. SetProgress(0.001)
        ' enters it, and SetProgress(1) in Finally leaves it even when DoHighlight throws.
        If rc.Tag IsNot Nothing Then Project.Settings.Highlight = CType(rc.Tag, HighlightType)
        If Project.IsValid AndAlso TypeOf e.Source Is RibbonControls.SplitButton Then
            UI.HideOverlay(SideID.none)
            SetProgress(0.001)
            Project.OnExecProgress(Nothing, ExecuteStage.Highlight, 0)
            Try
                Project.DoHighlight()
            Finally
                SetProgress(1)
            End Try
            theResult.DetailsSelectAndScroll()
        End If
        e.Handled = True
    End Sub
    Private Sub CanHighlight(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            e.CanExecute = True
            e.Handled = True
            If rcp IsNot Nothing Then
                ' The item whose Tag equals the current highlight type is checked, and untagged
                ' items are never checked.
                rcp.IsChecked = rc.Tag IsNot Nothing AndAlso Project.Settings.Highlight = rc.Tag
                rcp.Handled = True
            End If
        End If
    End Sub
    Private Sub OnOutline(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
        Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)

        ' A tagged command with a checkable parameter sets its outline option to the opposite of
        ' the parameter's IsChecked. The untagged OutlineExecute runs DoOutline in progress mode
        ' for a valid project.
        If rcp IsNot Nothing AndAlso rc?.Tag IsNot Nothing Then
            Project.Settings(CType(rc.Tag, OutlineFlag)) = Not (rcp.IsChecked)
        Else
            If Project.IsValid AndAlso (rc Is Commands.OutlineExecute) Then
                UI.HideOverlay(SideID.none)
                SetProgress(0.001)
                Project.OnExecProgress(Nothing, ExecuteStage.Outline, 0)
                Try
                    Project.DoOutline()
                Finally
                    SetProgress(1)
                End Try
                theResult.DetailsSelectAndScroll()
            End If
        End If
        e.Handled = True
    End Sub
    Private Sub CanOutline(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If IsReady Then
            Dim rc As RibbonCommand = TryCast(e.Command, RibbonCommand)
            Dim rcp As ICheckableCommandParameter = TryCast(e.Parameter, ICheckableCommandParameter)
            e.CanExecute = True
            e.Handled = True
            If rcp IsNot Nothing Then
                If rc?.Tag IsNot Nothing Then
                    rcp.Handled = True
                    ' Outline options are read through the Settings indexer, keyed by the
                    ' command's OutlineFlag.
                    rcp.IsChecked = Project.Settings(CType(rc.Tag, OutlineFlag))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Switches the results page between its progress and detail views. Values from 0.00001 to
    ''' 0.99999, inclusive, mean in progress; anything else, such as 0 or 1, means idle. Example:
    ''' Project_Execute passes 0.001, which locks the ribbon and shows the bar, and
    ''' ExecProject_Completed passes 0, which unlocks it and restores the details.
    ''' </summary>
    Public Sub SetProgress(perc As Double)
        If IsReady Then
            Select Case perc
                Case 0.00001 To 0.99999
                    ' IsHitTestVisible doubles as the in-progress marker. Only the first call of a
                    ' run locks the ribbon and results and clears the active project's cost.
                    If theRibbon.IsHitTestVisible Then
                        theRibbon.IsHitTestVisible = False
                        theResult.HitTest = False
                        My.Globals.sy.ActiveProject.cost.Clear()
                    End If
                    If tbProgress IsNot Nothing Then
                        With tbProgress
                            If .ProgressState <> Shell.TaskbarItemProgressState.Normal Then .ProgressState = Shell.TaskbarItemProgressState.Normal
                            .ProgressValue = perc
                        End With
                    End If
                    With theResult
                        ' The progress grid is shown once per run with a transparent background,
                        ' which OnCancelExec turns dark red. The detail row is collapsed to height
                        ' 0, then a layout pass and a UI.DoEvents call follow.
                        If .grProgress.Visibility <> Visibility.Visible Then
                            .grProgress.Background = Brushes.Transparent
                            .grProgress.Visibility = Visibility.Visible
                            .grProgress.IsEnabled = True
                            .grDetail.Visibility = Visibility.Collapsed
                            .rowDetail.MaxHeight = 0
                            .UpdateLayout()
                            UI.DoEvents(True, "SetProgress")
                        End If
                    End With
                    theResult.pbProgress.Value = perc
                    ' While Project.IsExecuting is true, no UI.DoEvents call is made here for each
                    ' progress update.
                    If Not Project.IsExecuting Then UI.DoEvents(False, "SetProgress")
                Case Else
                    With theResult
                        If .grProgress.Visibility <> Visibility.Collapsed Then
                            .grProgress.Visibility = Visibility.Collapsed
                            .grDetail.Visibility = Visibility.Visible
                            ' The detail row's MaxHeight is set back to a large cap after being
                            ' held at 0 during progress.
                            .rowDetail.MaxHeight = 160000
                            UI.DoEvents(False, "SetProgress")
                        End If
                        .pbProgress.Value = 0
                    End With
                    If Not theRibbon.IsHitTestVisible Then
                        theRibbon.IsHitTestVisible = True
                        theResult.HitTest = True
                    End If
                    If tbProgress IsNot Nothing Then
                        With tbProgress
                            If .ProgressState <> Shell.TaskbarItemProgressState.None Then .ProgressState = Shell.TaskbarItemProgressState.None
                            .ProgressValue = 0
                        End With
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Reduces the recent list to its filtered entries and stores the result in
    ''' My.Settings.RecentProjects. ToArray copies the entries first, so clearing Documents cannot
    ''' affect the list that is added back. BeginUpdate and EndUpdate bracket the change.
    ''' </summary>
    Public Sub SaveRecentDocs()
        With Me.theRibbon._recentDocManager
            Dim docs As IDocumentReference() = .FilteredDocuments.ToArray()
            With .Documents
                .BeginUpdate()
                .Clear()
                .AddRange(docs)
                .EndUpdate()
            End With
            My.Settings.RecentProjects = .Serialize()
        End With
    End Sub
    Private Sub EnsureStandardPopupAlignment()
        ' MenuDropAlignment True means menus drop right-aligned. The private static field behind
        ' it is then set to False by reflection, so popups open with standard left alignment. If
        ' the field is not found, nothing changes.
        If SystemParameters.MenuDropAlignment Then
            Dim fieldInfo As Reflection.FieldInfo = GetType(SystemParameters).GetField("_menuDropAlignment", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.[Static])
            If fieldInfo IsNot Nothing Then fieldInfo.SetValue(Nothing, False)
        End If
    End Sub
    Private Sub RibbonCtl_SelectedTabChanging(sender As Object, e As RibbonControls.TabPropertyChangingRoutedEventArgs) Handles theRibbon.SelectedTabChanging
        ' Maps ribbon tab changes onto the inner TabControl, which then enables the matching page.
        ' Other ribbon tabs leave the page as it is.
        If (e.NewValue Is theRibbon.ribbonTabSelect) Then
            theTab.SelectedItem = tabSelect
        ElseIf (e.NewValue Is theRibbon.ribbonTabResults) Then
            theTab.SelectedItem = tabResult
        End If
        e.Handled = True
    End Sub
    Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles theTab.SelectionChanged
        ' SelectionChanged bubbles up from nested selectors such as combo boxes and grids, so only
        ' the TabControl's own changes are acted on.
        If e.OriginalSource IsNot theTab Then Return
        ' Index 0 hides the ribbon and disables both pages. Index 1 enables the selection page and
        ' index 2 the results page, each disabling the other. The Nothing checks in case 0 cover a
        ' change raised before the named elements are set.
        Select Case theTab.SelectedIndex
            Case 0
                If theRibbon IsNot Nothing Then theRibbon.Visibility = Visibility.Collapsed
                If theSelect IsNot Nothing Then theSelect.IsEnabled = False
                If theResult IsNot Nothing Then theResult.IsEnabled = False
            Case 1
                theRibbon.Visibility = Visibility.Visible
                theResult.IsEnabled = False
                theSelect.IsEnabled = True
            Case 2
                theRibbon.Visibility = Visibility.Visible
                theSelect.IsEnabled = False
                theResult.IsEnabled = True
        End Select
    End Sub
    ''' <summary>
    ''' Closes the application menu and selects the selection ribbon tab.
    ''' RibbonCtl_SelectedTabChanging then carries that choice to theTab.
    ''' </summary>
    Public Sub GoToFirstPage()
        If theRibbon IsNot Nothing Then
            theRibbon.IsApplicationMenuOpen = False
            theRibbon.SelectedTab = theRibbon.ribbonTabSelect
        End If
    End Sub
    Public Sub GotoResultsPage()
        If theRibbon IsNot Nothing Then
            theRibbon.IsApplicationMenuOpen = False
            theRibbon.SelectedTab = theRibbon.ribbonTabResults
        End If
    End Sub
    Public Sub Project_Execute(Optional FirstRun As Boolean = False)
        If Project.IsValid Then
            Project.IsExecuting = True
            Project.IsCancelled = False

            Dim p As Pair
            For Each p In Project.TodoList()
                p.Results.Counts.Clear(True)
            Next
            ' The backing field is set directly, so the change notification for IsMapped is raised
            ' by hand.
            Project._isMapped = True
            Project.OnPropertyChanged(NameOf(Project.IsMapped))
            SetProgress(0.001)
            GotoResultsPage()
            ' A full run, or one with no active pair, starts from the first pair.
            If Project.ExecuteScope = ExecuteScope.All OrElse Project.ActivePair Is Nothing Then Project.Pairs.First().Activate()
            theResult.dgCounts.Focus()

            UI.DoEvents(True, "Project_Execute")
            ' The returned operation is kept so that OnCancelExec, WaitForDispatcherOperations and
            ' ExecProject_Completed can refer to the run.
            dopExecProject = Dispatcher.BeginInvoke(
                Sub()
                    Project.Execute(FirstRun)
                End Sub, DispatcherPriority.Background)
        End If
    End Sub
    Private Sub OnCancelExec(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Acts only while a run is queued or in progress: it turns the progress grid dark red and
        ' sets Project.IsCancelled. WaitForDispatcherOperations calls it with Nothing arguments,
        ' which the e check allows.
        If dopExecProject IsNot Nothing Then
            theResult.grProgress.Background = Brushes.DarkRed
            Project.IsCancelled = True
        End If
        If e IsNot Nothing Then e.Handled = True
    End Sub

    Private Sub ExecProject_Completed(sender As Object, e As EventArgs) Handles dopExecProject.Completed
        ' Leaves progress mode first. For a project that still exists and is valid, it then clears
        ' the execution flags, makes sure the results tab is shown, restores the scope saved in
        ' OnExecute and refreshes the counts grid. The operation reference is cleared on every
        ' path.
        SetProgress(0)
        If (Project Is Nothing) OrElse Project.IsDisposed Then
            dopExecProject = Nothing
            Return
        End If
        Project.IsExecuting = False
        Project.IsCancelled = False
        If Not Project.IsValid Then
            dopExecProject = Nothing
            theRibbon.SelectedTab = theRibbon.ribbonTabSelect
            Return
        End If
        If theRibbon.SelectedTab IsNot theRibbon.ribbonTabResults Then theRibbon.SelectedTab = theRibbon.ribbonTabResults
        If Project.ExecuteScope <> scope Then Project.ExecuteScope = scope
        Project.ActiveView.Clear()
        theResult.UpdateLayoutGridCounts()
        theResult.SelectActiveResult()
        dopExecProject = Nothing
    End Sub
    ''' <summary>
    ''' Runs for each ProjectActivate event, and from LoadProject for a project activated earlier.
    ''' It re-enables the control, shows the first page, recalculates the active project and routes
    ''' its Progress events to SetProgress.
    ''' </summary>
    Private Sub OnProjectActivate()
        IsEnabled = True
        GoToFirstPage()
        My.Globals.sy.ActiveProject.DoCalc()
        My.Globals.Status(Nothing, Nothing, -1, -1)
        AddHandler My.Globals.sy.ActiveProject.Progress, AddressOf SetProgress
    End Sub
    ''' <summary>
    ''' Counterpart to OnProjectActivate: it disables the control and detaches SetProgress from the
    ''' active project's Progress event.
    ''' </summary>
    Private Sub OnProjectDispose()
        IsEnabled = False
        RemoveHandler My.Globals.sy.ActiveProject.Progress, AddressOf SetProgress
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        ' Only MinHeight changes are reported, and not while the ribbon's application menu is
        ' open.
        If (e.Property Is UserControl.MinHeightProperty) AndAlso Not theRibbon.IsApplicationMenuOpen Then RaiseEvent MinSizeChanged(Me.ActualWidth, Me.ActualHeight)
    End Sub
End Class
End Namespace
