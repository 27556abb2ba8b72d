' Shows and edits the application license inside a WPF user control, and runs online activation.
' On load, it reloads the shared license object and binds it as the DataContext. It then shows or
' hides tabs depending on whether the license is writable and already has keys. Online activation
' posts the activation string to a server through NetClient, and the completion handler parses the
' reply, stores any returned key, shows the outcome and starts a timer that later clears the
' result text. The node handlers edit License.View.Nodes in memory and mark it dirty; commit
' writes the list back to the license data and saves, while cancel reloads it from that data.
Imports System.Net
Imports System.Text
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Dorveren.Licensing

Namespace Wpf
Friend Class LicenseControl : Inherits UserControl
    ''' <summary>
    ''' Works as the in-progress flag for online activation: it is set when a request starts and
    ''' cleared when it completes. Because it is declared WithEvents, assigning a new client hooks
    ''' up the completion handler.
    ''' </summary>
    Private WithEvents ActivationClient As NetClient
    ''' <summary>
    ''' Clears the activation result banner, with its interval chosen per outcome; the tick handler
    ''' disables it, so it fires only once per start.
    ''' </summary>
    Private WithEvents ActivationCleanupTimer As New DispatcherTimer

    ''' <summary>
    ''' Returns Nothing once the control has unloaded and cleared its DataContext, which is why the
    ''' CanExecute handlers and OnActivationComplete test for Nothing.
    ''' </summary>
    Friend ReadOnly Property License As License
        Get
            Return CType(DataContext, License)
        End Get
    End Property

    Private Sub LicenseControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Reloads the license from storage each time the control loads, so the bound view shows
        ' current data rather than what was loaded last time.
        My.Globals.sy.License.Load()
        DataContext = My.Globals.sy.License
        AddHandler License.View.ActivationComplete, AddressOf OnActivationComplete
        ResetTabControl()
    End Sub

    Private Sub LicenseControl_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        DataContext = Nothing
    End Sub

    Public Sub DoFocus(ByVal ctrl As UIElement)
        ' Queues the focus call at Input priority so it runs after pending layout, such as a tab
        ' that has just become visible, has been processed.
        Dispatcher.BeginInvoke(Sub() ctrl.Focus(), DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Handles activation that finishes outside the online button path. ACT and TRF copy the typed
    ''' key into ActivationKey and report; every directive then returns to the info tab and
    ''' recomputes which tabs are shown.
    ''' </summary>
    Private Sub OnActivationComplete(ByVal directive As ActivationDirectives)
        Select Case directive
            Case ActivationDirectives.ACT
                If License IsNot Nothing Then License.View.ActivationKey = License.View.ActivationKeyInput
                UI.Msg(My.Resources.LicenseActivation_Activate_01, UI.Owner.License, MessageBoxImage.Information, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
            Case ActivationDirectives.TRF
                If License IsNot Nothing Then License.View.ActivationKey = License.View.ActivationKeyInput
                UI.Msg(My.Resources.LicenseActivation_Transfer_06, UI.Owner.License, MessageBoxImage.Information, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
        End Select
        _tabCtrl.SelectedItem = _tabInfo
        ResetTabControl()
    End Sub

#Region " Tab Control "

    ''' <summary>
    ''' A writable license shows exactly one of the edit tab (no keys yet) or the view tab (keys
    ''' present), while a read-only one shows only the file tab. Any exception, such as License
    ''' still being Nothing, is swallowed and leaves the tabs as they were.
    ''' </summary>
    Private Sub ResetTabControl()
        Try
            If License.IsReadWrite Then
                _tabEdit.Visibility = If(License.HasKeys, Visibility.Collapsed, Visibility.Visible)
                _tabView.Visibility = If(License.HasKeys, Visibility.Visible, Visibility.Collapsed)
                _tabHack.Visibility = Visibility.Collapsed
                _tabFile.Visibility = Visibility.Collapsed
            Else
                _tabEdit.Visibility = Visibility.Collapsed
                _tabView.Visibility = Visibility.Collapsed
                _tabHack.Visibility = Visibility.Collapsed
                _tabFile.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A Ctrl+right-click on the info tab header toggles the hidden hack tab; without Ctrl the
    ''' click is still marked handled and nothing changes.
    ''' </summary>
    Private Sub _tabInfo_CtrlClick(sender As Object, e As MouseButtonEventArgs) Handles _tabInfo.MouseRightButtonDown

        Try
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then

                ' OriginalSource is typed Object, so Text and TemplatedParent are late-bound;
                ' these checks limit the toggle to clicks on the header text or the tab's own
                ' chrome, not on its content.
                Dim isFromText = (TypeOf e.OriginalSource Is TextBlock AndAlso e.OriginalSource.Text = _tabInfo.Header)
                Dim isFromChrome = (TypeOf e.OriginalSource Is ActiproSoftware.Windows.Controls.Primitives.ElementChrome AndAlso e.OriginalSource.TemplatedParent Is _tabInfo)
                If isFromText OrElse isFromChrome Then
                    ' Hiding first reselects the info tab so a collapsed tab is not left selected;
                    ' showing also makes the view tab visible and selects the hack tab.
                    Select Case _tabHack.Visibility
                        Case Visibility.Visible
                            _tabInfo.IsSelected = True
                            _tabHack.Visibility = Visibility.Collapsed
                        Case Visibility.Collapsed
                            _tabView.Visibility = Visibility.Visible
                            _tabHack.Visibility = Visibility.Visible
                            _tabHack.IsSelected = True
                    End Select
                End If
            End If
            e.Handled = True
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region " Hack "

    ''' <summary>
    ''' A Ctrl+right-click on the refresh button toggles a text box holding the license dump; hiding
    ''' it also clears the text.
    ''' </summary>
    Private Sub _btnRefresh_CtrlClick(sender As Object, e As MouseButtonEventArgs) Handles _btnFileRefresh.MouseRightButtonDown
        If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
            Select Case _txtLicDump.Visibility
                Case Visibility.Collapsed
                    _txtLicDump.Visibility = Visibility.Visible
                    _txtLicDump.Text = My.Globals.sy.License.LicDump()
                Case Else
                    _txtLicDump.Visibility = Visibility.Collapsed
                    _txtLicDump.Text = Nothing
            End Select
        End If
        e.Handled = True
    End Sub

#End Region

#Region " Online Activation "

    ''' <summary>
    ''' Runs the browser activation path. It clears the previous result and copies the activation
    ''' string to the clipboard for pasting into the web page. On Error Resume Next lets a failing
    ''' step, such as a busy clipboard, be skipped while the rest still runs.
    ''' </summary>
    Private Sub _hyperlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs) Handles _hypActivationBrowse.RequestNavigate
        On Error Resume Next
        _txtActivationResult.Text = String.Empty
        _txtActivationResult.Background = Brushes.Transparent
        _edtActivationString.SelectAll()
        _edtActivationString.Focus()
        Clipboard.Clear()
        Clipboard.SetText(License.View.ActivationString)
        ' If the hardware IDs could not be read, it shows the view tab so the status is visible
        ' and stops before opening the browser.
        If License.Status.Status_Host = StatusCode.HostNotFound Then
            _tabView.Visibility = Visibility.Visible
            UI.Msg("There's a problem with reading your Hardware IDs.", UI.Owner.Excel, MessageBoxImage.Error, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
            Exit Sub
        End If
        ' Highlights the key field where the key from the web page is expected to be pasted.
        _edtActKey.Background = Brushes.LightYellow
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    Private Sub _btnActOnline_Click(sender As Object, e As RoutedEventArgs) Handles _btnActOnline.Click
        ' Ignores clicks while a request is still outstanding.
        If ActivationClient IsNot Nothing Then Exit Sub
        If License.Status.Status_Host = StatusCode.HostNotFound Then
            _tabView.Visibility = Visibility.Visible
            ' Toggles _tabEdit.Tag exactly as a manual right-click would; the handler never reads
            ' its arguments, so passing Nothing is harmless there.
            _btnActOnline_MouseRightButtonDown(Nothing, Nothing)
            UI.Msg("There's a problem with reading your Hardware IDs.", UI.Owner.Excel, MessageBoxImage.Error, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
            Exit Sub
        End If
        _txtActivationResult.Text = String.Empty
        _txtActivationResult.Background = Brushes.Transparent
        _pgbOnline.Visibility = Visibility.Visible
        ' Lets the progress bar render before the request is set up.
        UI.DoEvents(False, "_btnActOnline_Click")
        ActivationClient = New NetClient
        Dim data = New Specialized.NameValueCollection
        data.Add("data", License.View.ActivationString)
        Dim url = New Uri(My.Settings.ActivationServerUrl)
        ' The server receives a single form field named "data" holding the activation string; the
        ' upload is started from a queued dispatcher call.
        Dispatcher.BeginInvoke(Sub() ActivationClient.UploadValuesAsync(url, data))
    End Sub

    Private Sub _btnActOnline_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles _btnActOnline.MouseRightButtonDown
        ' Toggles Tag between "1" and "0": Val("1") is 1, which is treated as True and gives "0",
        ' while "0" gives Val 0 and therefore "1".
        _tabEdit.Tag = If(Val(_tabEdit.Tag), "0", "1")
    End Sub

    Private Sub _actClient_UploadValuesCompleted(ByVal sender As Object, ByVal e As System.Net.UploadValuesCompletedEventArgs) Handles ActivationClient.UploadValuesCompleted
        ' Stays 0 for cancelled, failed or unrecognized replies, and that value then reaches the
        ' Select below.
        Dim responseEnum As LicenseActivation = 0
        Dim responseText As String = String.Empty
        _pgbOnline.Visibility = Visibility.Collapsed

        If e.Cancelled Then
            responseText = "Activation cancelled..."
        ElseIf e.Error IsNot Nothing Then
            responseText = My.Resources.Activation_NoConnection & vbLf & My.Resources.LicenseError_Activation8 & " " & e.Error.Message
        Else
            Dim response As String = Encoding.ASCII.GetString(e.Result)
            ' Two reply formats are accepted. A reply of 21 characters once its dashes are removed
            ' is taken as an activation key, and the result code is read from the decoded key.
            ' Otherwise, a reply whose third character is a colon carries a code before it:
            ' "07:..." gives Val("07") = 7.
            If Len(response.Replace("-", String.Empty)) = 21 Then
                License.View.ActivationKey = response
                responseEnum = License.View.Key.Bits.Act.Result
                responseText = Converters.ResourceEnumConverterBase.ConvertToString(responseEnum, True)
            ElseIf response.Length > 2 AndAlso response.Substring(2, 1) = ":" Then
                responseEnum = CByte(Val(response.Substring(0, 2)))
                responseText = Converters.ResourceEnumConverterBase.ConvertToString(responseEnum, True)
            Else
                responseText = "Unrecognized response from server"
            End If
        End If

        Select Case responseEnum
            ' These codes mean success. A network file on an edition other than Professional opens the
            ' node list, at sub-tab index 1, so the machines can be entered.
            Case LicenseActivation.Activate_01, LicenseActivation.Activate_02, LicenseActivation.Activate_03, LicenseActivation.Transfer_06, LicenseActivation.Transfer_07
                If License.IsNetworkFile AndAlso Not License.Edition = Editions.Professional Then
                    _tabCtrl.SelectedItem = _tabView
                    _tabCtrlKeyNode.SelectedIndex = 1
                Else
                    _tabCtrl.SelectedItem = _tabInfo
                End If
                ResetTabControl()
                UI.Msg(responseText, UI.Owner.License, MessageBoxImage.Information, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
            ' These two codes keep the user on the form with focus in the answer box, and the
            ' message clears after 5 seconds.
            Case LicenseActivation.Response_11, LicenseActivation.Response_19
                _txtActivationResult.Text = responseText
                _txtActivationResult.Background = Brushes.LightYellow
                _edtActAnswer.Focus()
                ActivationCleanupTimer.Interval = New TimeSpan(0, 0, 5)
                ActivationCleanupTimer.IsEnabled = True
                Beep()
            ' Any other outcome sets Tag to "1" and leaves the message visible for 2 minutes.
            Case Else
                _txtActivationResult.Text = responseText
                _txtActivationResult.Background = Brushes.LightYellow
                _tabEdit.Tag = "1"
                ActivationCleanupTimer.Interval = New TimeSpan(0, 2, 0)
                ActivationCleanupTimer.IsEnabled = True
                Beep()
        End Select

        ' Runs for every outcome, so the next click is accepted; clearing the WithEvents field
        ' also detaches this handler from the finished client.
        ActivationClient = Nothing
    End Sub

    ''' <summary>
    ''' Clears the result banner and stops the timer, making each start a single delayed clear.
    ''' </summary>
    Private Sub CleanUp_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ActivationCleanupTimer.Tick
        _txtActivationResult.Text = String.Empty
        _txtActivationResult.Background = Brushes.Transparent
        ActivationCleanupTimer.IsEnabled = False
    End Sub

#End Region

#Region " File "

    Private Sub _btnFileBlank_Click(sender As Object, e As RoutedEventArgs) Handles _btnFileBlank.Click
        License.SaveBlank()
    End Sub

    Private Sub _btnFileRefresh_Click(sender As Object, e As RoutedEventArgs) Handles _btnFileRefresh.Click
        License.Load()
    End Sub

#End Region

#Region " Edit "

    Private Sub _btnKeyCreate_Click(sender As Object, e As RoutedEventArgs) Handles _btnKeyCreate.Click
        License.KeyCreate()
        _tabEdit.IsSelected = True
    End Sub

    Private Sub _btnKeyDelete_Click(sender As Object, e As RoutedEventArgs) Handles _btnKeyDelete.Click
        ' After deleting a key, it selects a remaining key and recomputes the tabs, so removing
        ' the last key switches back to the edit tab.
        License.KeyDelete()
        License.KeySelect()
        ResetTabControl()
    End Sub

    Private Sub _btnKeyEdit_Click(sender As Object, e As RoutedEventArgs) Handles _btnKeyEdit.Click
        _tabEdit.IsSelected = True
        DoFocus(_edtActAnswer)
    End Sub

    Private Sub _btnLicensePath_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles _btnLicensePath.Click
        License.SetLicensePath()
    End Sub

#End Region

#Region " Nodes "

    Private Sub _btnNodesAdd_Click(sender As Object, e As RoutedEventArgs) Handles _btnNodesAdd.Click
        ' Saves only when the current machine was added to the node list; otherwise it just beeps.
        If License.View.Nodes.AddCurrent() Then
            License.Save()
        Else
            Beep()
        End If
        e.Handled = True
    End Sub

    Private Sub _btnNodesCopy_Click(sender As Object, e As RoutedEventArgs) Handles _btnNodesCopy.Click
        Dim sNode As New StringBuilder
        For Each node In License.View.Nodes
            ' Writes one line per node as ID, tab, description, CRLF, which is the same layout the
            ' paste handler parses.
            sNode.AppendFormat("{0}{1}{2}{3}", node.NodeID, Chr(9), node.Desc, vbCrLf)
        Next
        Clipboard.SetText(sNode.ToString)
        e.Handled = True
    End Sub

    Private Sub _btnNodesPaste_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles _btnNodesPaste.Click
        ' Normalizes CRLF to LF and trims trailing line feeds before splitting, so a final newline
        ' does not produce an empty entry.
        Dim clipboardStrings = Clipboard.GetText.Replace(vbCrLf, vbLf).TrimEnd(CChar(vbLf)).Split(CChar(vbLf))
        Dim list As New List(Of NodeItem)
        ' Reads at most NumNodes lines; lines with three or more tab-separated fields are skipped.
        For Each line In clipboardStrings.Take(License.View.NumNodes)
            Dim parts = line.Split(CChar(vbTab))
            Select Case parts.Count
                Case 1
                    list.Add(New NodeItem(License.View.Key.ID, parts(0), ""))
                Case 2
                    list.Add(New NodeItem(License.View.Key.ID, parts(0), parts(1)))
            End Select
        Next
        ' Drops entries with a blank ID; for example, a line such as a tab followed by a
        ' description yields an empty ID and is removed.
        list.RemoveAll(Function(n) String.IsNullOrWhiteSpace(n.NodeID))
        If list.Count = 0 Then
            UI.Msg(My.Resources.ButtonNodesPasteError, UI.Owner.License, MessageBoxImage.Error, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
            Exit Sub
        End If
        ' Replaces the whole list in memory and marks it dirty; nothing is saved until commit.
        License.View.Nodes.ReplaceAll(list.Take(License.View.NumNodes))
        License.View.Nodes.IsDirty = True
        e.Handled = True
    End Sub

    Private Sub _btnNodesCommit_Click(sender As Object, e As RoutedEventArgs) Handles _btnNodesCommit.Click
        ' Copies the edited list into the license data first, because Save persists that data
        ' rather than the view list.
        License.View.Nodes.SaveToData()
        License.Save()
    End Sub

    Private Sub _btnNodesCancel_Click(sender As Object, e As RoutedEventArgs) Handles _btnNodesCancel.Click
        License.View.Nodes.ReadFromData()
    End Sub

    ''' <summary>
    ''' When no license is bound, CanExecute keeps its default of False, so the command stays
    ''' disabled.
    ''' </summary>
    Private Sub SaveNodes_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If License Is Nothing Then Exit Sub
        e.CanExecute = License.View.Nodes.IsDirty : e.Handled = True
    End Sub

    Private Sub UndoNodes_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If License Is Nothing Then Exit Sub
        e.CanExecute = License.View.Nodes.IsDirty : e.Handled = True
    End Sub

#End Region

    ''' <summary>
    ''' Clears any validation error on focus and reloads the text from its source, so a stale error
    ''' mark disappears while the user edits.
    ''' </summary>
    Private Sub ValidationFields_GotFocus(sender As Object, e As RoutedEventArgs) Handles _edtRegKey.GotFocus, _edtActAnswer.GotFocus, _edtActKey.GotFocus
        Dim be As BindingExpression = sender.GetBindingExpression(TextBox.TextProperty)
        Validation.ClearInvalid(be)
        be.UpdateTarget()
    End Sub

    Private Sub _edtActAnswer_KeyUp(sender As Object, e As KeyEventArgs) Handles _edtActAnswer.KeyUp
        ' Return or Tab moves focus to the online button, but only while it is visible and
        ' enabled.
        If e.Key = Key.Return OrElse e.Key = Key.Tab Then
            If _btnActOnline.IsVisible AndAlso _btnActOnline.IsEnabled Then _btnActOnline.Focus()
        End If
    End Sub

    Private Sub _edtActivationString_GotFocus(sender As Object, e As RoutedEventArgs) Handles _edtActivationString.GotFocus
        _edtActivationString.SelectAll()
    End Sub

    Private Sub _tabCtrl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles _tabCtrl.SelectionChanged
        ' SelectionChanged also bubbles up from the nested key and node tab control, so the
        ' identity checks below act only on this control's own tabs.
        e.Handled = True
        If e.AddedItems.Count > 0 AndAlso e.AddedItems(0) Is _tabEdit Then
            _tabEdit.Visibility = Visibility.Visible
            _tabEdit.Tag = "0"
            ' Lets pending binding updates finish before the registration key text is tested to
            ' choose which field gets focus.
            ForceUpdate()
            If _edtRegKey.Text.Length = 0 Then
                DoFocus(_edtRegKey)
            Else
                DoFocus(_edtActAnswer)
            End If
        ElseIf e.AddedItems.Count > 0 AndAlso e.AddedItems(0) Is _tabView Then
            ' And binds tighter than OrElse, so this reads as (network file and status OK) or a
            ' node error category, and either case opens the nodes sub-tab.
            If License.IsNetworkFile AndAlso License.Status.Status = StatusCode.StatusOk OrElse License.Status.Status_Category = StatusCode.ErrorNode Then
                _tabCtrlKeyNode.SelectedItem = _tabNodes
            Else
                _tabCtrlKeyNode.SelectedItem = _tabKeys
            End If
        End If
    End Sub

#Region " Data Grid "

    Private Sub _dgNodes_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles _dgNodes.CellEditEnding
        ' Any finished cell edit marks the node list dirty, which enables commit and undo.
        License.View.Nodes.IsDirty = True
    End Sub

    Private Sub _dgNodes_RowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs) Handles _dgNodes.RowEditEnding
        If e.EditAction = DataGridEditAction.Commit Then
            ' Only committed row edits raise a Reset notification, so bound views refresh and the
            ' list is marked dirty.
            License.View.Nodes.OnCollectionChanged(Specialized.NotifyCollectionChangedAction.Reset)
            License.View.Nodes.IsDirty = True
        End If
    End Sub

    Private Sub _dgNodes_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs) Handles _dgNodes.PreparingCellForEdit
        ' Upper-cases the first displayed column when editing starts and restores the previous
        ' selection afterwards.
        If e.Column.DisplayIndex = 0 Then
            Dim txt = CType(e.EditingElement, TextBox)
            If txt.Text.Length > 0 AndAlso txt.Text <> txt.Text.ToUpperInvariant Then
                Dim iStart = txt.SelectionStart
                Dim iLen = txt.SelectionLength
                txt.Text = txt.Text.ToUpperInvariant
                txt.Select(iStart, iLen)
            End If
        End If
    End Sub

#End Region

    ' Force update of UI resetting object to enable or disable
    Private Sub ForceUpdate()
        ' Invoking an empty action at ContextIdle blocks until the dispatcher has processed all
        ' higher-priority work, including layout and data binding.
        Dispatcher.Invoke(Sub() Return, DispatcherPriority.ContextIdle)
    End Sub

End Class

End Namespace
