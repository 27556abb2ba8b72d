' Code-behind for a WPF control that edits the Pair held in its DataContext. Routed command
' handlers let the user pick a worksheet range for one side through Excel's InputBox, add DBItem
' entries from a combo box to the DBPrim list, and clear, delete or reorder list box items. Each
' Can handler enables its command for the current state. Selection handlers keep the options combo
' box and the tabs in step, and DataContextChanged picks the starting tab and option for each new
' Pair.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Dorveren.Linkers
Imports Microsoft.Office.Interop

Namespace Wpf
Friend Class SelectDetailsControl
    ''' <summary>
    ''' Returns Nothing when the DataContext is missing or not a Pair, which CanRGDialog checks
    ''' before enabling the range dialog.
    ''' </summary>
    Private ReadOnly Property thePair As Pair
        Get
            Return TryCast(Me.DataContext, Pair)
        End Get
    End Property

    Private Sub OnRGDialog(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim side = CType(e.Parameter, SideID)
        e.Handled = True
        Dim win As Excel.Window = Me.thePair.Project.Window(side)
        If win.IsNada Then Exit Sub
        ' Remembers whether the scroller was on, so that only a scroller this method turned off is
        ' turned back on at the end.
        Dim chkScroll As Boolean = UI.Scroller.IsEnabled
        If chkScroll Then UI.Scroller.IsEnabled = False
        If My.Globals.xl.IsSDI Then DirectCast(UI.Wnd, UIElement).IsEnabled = False
        win.Activate()
        Dim prspair As Pair.PairSide = Me.thePair(side)
        ' Type 8 makes Excel's InputBox return a Range, and on cancel the result is not a Range,
        ' so TryCast leaves rng as Nothing.
        Dim rng = TryCast(My.Globals.xl.InputBox(My.Resources.SelectPairRangeInputBoxPrompt,
                                    String.Concat(My.Resources.obj_Worksheet, ":", prspair.SheetName), prspair.RangeAddr,
                              Type:=8), Excel.Range)
        Dim oRng As String = Nothing
        Try
            If rng IsNot Nothing Then
                ' Address(0, 0) gives a relative address without dollar signs. If reading
                ' AddressName on the next line throws, the exception is swallowed and this plain
                ' address stays in oRng.
                oRng = rng.Address(0, 0)
                oRng = rng.AddressName
            End If
        Catch ex As Exception
        End Try
        Try
            ' The setter can reject the address, and its exception message is shown through UI.Msg
            ' instead of propagating.
            prspair.RangeAddr = oRng
        Catch ex As Exception
            UI.Msg(ex.Message, UI.Owner.Excel, MessageBoxImage.Hand, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
        End Try
        If My.Globals.xl.IsSDI Then DirectCast(UI.Wnd, UIElement).IsEnabled = True
        If chkScroll Then UI.Scroller.IsEnabled = True
        UI.Focus()
    End Sub

    Private Sub CanRGDialog(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        ' The command stays disabled until a side parameter and a Pair are both present. Routing
        ' stops here either way.
        If e.Parameter IsNot Nothing AndAlso Me.thePair IsNot Nothing Then
            e.CanExecute = True : e.ContinueRouting = False
        End If
        e.Handled = True
    End Sub

    Private Sub OnDBAddKey(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If e IsNot Nothing Then
            ' Only acts when the command came from a ComboBox; its selected DBItem, if any, goes
            ' into DBPrim.
            Dim cboMe = TryCast(e.OriginalSource, ComboBox)
            If cboMe IsNot Nothing Then
                Dim dbVal As DBItem = CType(cboMe.SelectedItem, DBItem)
                If dbVal IsNot Nothing Then Me.thePair.DBPrim.Add(dbVal)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub CanDBAddKey(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        ' For any other source, CanExecute keeps its default and routing continues.
        Dim cboMe = TryCast(e.OriginalSource, ComboBox)
        If cboMe IsNot Nothing Then
            e.CanExecute = cboMe.HasItems
            e.ContinueRouting = False
        End If
    End Sub

    Private Sub OnListBoxMenu(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim lbx = TryCast(sender, ListBox)
        ' Dispatches on the command name. The index arithmetic relies on CanListBoxMenu, so Move
        ' never gets an index outside the list.
        Dim itms = TryCast(lbx.ItemsSource, Collections.ObjectModel.ObservableCollection(Of DBItem))
        Dim cmd As String = TryCast(e.Command, RoutedCommand).Name
        Select Case cmd
            Case "ListBoxClear" : itms.Clear()
            Case "ListBoxDelete" : itms.RemoveAt(lbx.SelectedIndex)
            Case "ListBoxMoveUp" : itms.Move(lbx.SelectedIndex, lbx.SelectedIndex - 1)
            Case "ListBoxMoveDown" : itms.Move(lbx.SelectedIndex, lbx.SelectedIndex + 1)
        End Select
        e.Handled = True
    End Sub

    Private Sub CanListBoxMenu(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        Dim lbx = TryCast(sender, ListBox)
        Dim cmd As String = TryCast(e.Command, RoutedCommand).Name
        Select Case cmd
            Case "ListBoxClear" : e.CanExecute = lbx.HasItems
            Case "ListBoxDelete" : e.CanExecute = lbx.SelectedIndex <> -1
            Case "ListBoxMoveUp" : e.CanExecute = lbx.SelectedIndex > 0
            Case "ListBoxMoveDown" : e.CanExecute = lbx.SelectedIndex <> -1 AndAlso lbx.SelectedIndex < lbx.Items.Count - 1
        End Select
        e.Handled = True
    End Sub

    Private Sub cboDBFields_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles cboDBFields.MouseDoubleClick
        With Me.cboDBFields
            If .SelectedItem IsNot Nothing Then
                Dim dbVal As DBItem = CType(.SelectedItem, DBItem)
                Me.thePair.DBPrim.Add(dbVal)
            End If
        End With
        e.Handled = True
    End Sub

    Private Sub misc_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ctlWSOptions.SelectionChanged, cboDBFields.SelectionChanged, lstDBKeys.SelectionChanged, ctlDBOptions.SelectionChanged
        ' Marks these child selection changes as handled, so they do not bubble into
        ' theDetails_SelectionChanged.
        e.Handled = True
    End Sub

    Private Sub theDetails_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles theDetails.SelectionChanged
        With e
            ' SelectionChanged bubbles, so OriginalSource tells the tab control's own change apart
            ' from the options combo box's.
            If theDetails Is .OriginalSource Then
                If .AddedItems.Contains(Me.tabOptions) AndAlso tabOptions.IsFocused Then Me.cboOptions.IsDropDownOpen = True
                .Handled = True : Exit Sub
            End If
            If cboOptions Is .OriginalSource Then
                Me.tabOptions.IsSelected = True
                If Me.DataContext IsNot Nothing Then
                    With CType(Me.DataContext, Pair)
                        ' Index -1 is reset to 0. Index 0 clears DB keys and options on a DB pair,
                        ' and index 1 clears worksheet options on a 1on1 pair.
                        Select Case Me.cboOptions.SelectedIndex
                            Case -1
                                Me.cboOptions.SelectedIndex = 0
                            Case 0
                                If .IsDB Then .DBKeys = String.Empty : .DBOptions = DatabaseOptions.NotSet
                            Case 1
                                If .Is1on1 Then .WSOptions = WorksheetOptions.NotSet
                        End Select
                    End With
                End If
                .Handled = True
            End If
        End With
    End Sub

    Private Sub cboOptions_DropDownOpened(sender As Object, e As EventArgs) Handles cboOptions.DropDownOpened
        tabOptions.IsSelected = True
    End Sub

    Private Sub theDetails_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles theDetails.IsEnabledChanged
    End Sub

    Private Sub SelectDetailsControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' With no Pair, the control returns to the ranges tab. A DB pair opens on options index 1,
        ' a 1on1 pair opens on index 0 on the options tab, and any other pair opens on the ranges
        ' tab.
        If e.NewValue Is Nothing Then
            Me.tabRanges.IsSelected = True
            Me.cboOptions.SelectedIndex = 0
        Else
            With CType(e.NewValue, Pair)
                If .IsDB Then
                    Me.cboOptions.SelectedIndex = 1
                    Me.tabOptions.IsSelected = True
                ElseIf .Is1on1 Then
                    Me.cboOptions.SelectedIndex = 0
                    Me.tabOptions.IsSelected = True
                Else
                    Me.cboOptions.SelectedIndex = 0
                    Me.tabRanges.IsSelected = True
                End If
            End With
        End If
    End Sub
End Class
End Namespace
