' Keeps one shared, bindable list of workbooks, with the open ones first and then recent files
' that are not already open, each carrying a running index. Refresh builds a fresh list from Excel
' and merges it into the existing collection in place rather than replacing it. It then raises
' Changed once if anything differed. Find maps an open workbook back to its entry by full name or
' by OneDrive keys. All matching relies on WorkbookListItem equality by Key.
Imports System.Collections.ObjectModel
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Namespace Wpf
  Friend Class WorkbookListManager

#Region " Properties "

    ''' <summary>
    ''' Starts with one placeholder item built from an empty path, which the first Refresh removes
    ''' unless the fresh list holds an item with the same key.
    ''' </summary>
    Private Shared _WorkbookList As ObservableCollection(Of WorkbookListItem) = New ObservableCollection(Of WorkbookListItem)(
                 New WorkbookListItem() {
                 New WorkbookListItem(WorkbookListGroup.OpenExcel, 0, "")
                 })
    Public Shared Property WorkbookList As ObservableCollection(Of WorkbookListItem)
      Get
        Return _WorkbookList
      End Get
      Set(ByVal e As ObservableCollection(Of WorkbookListItem))
        _WorkbookList = e
      End Set
    End Property

#End Region

#Region " Events "
    Public Delegate Sub ChangedEventHandler()
    Public Shared Event Changed As ChangedEventHandler
#End Region

#Region " Public Methods "

    Public Shared Sub Refresh()
      Dim sw As Stopwatch = Stopwatch.StartNew
      Dim lst As List(Of WorkbookListItem) = CurrentList()
      Dim dst As ObservableCollection(Of WorkbookListItem) = WorkbookList
      ' Measured before the merge, because afterwards the two sets match; the join below can still
      ' set it for regrouped items.
      Dim Changed As Boolean = (lst.Except(dst).Count > 0) OrElse (dst.Except(lst).Count > 0)
      Try
        ' Set operations use key equality, so existing objects with matching keys stay in the
        ' collection; only new keys are added and vanished ones removed.
        lst.Except(dst).ToList.ForEach(Sub(itm) dst.Add(itm))
        dst.Except(lst).ToList.ForEach(Sub(itm) dst.Remove(itm))
        ' Pairs each kept item with its fresh counterpart by key hash and copies Grp and Idx over.
        ' For example, an entry shown as OpenExcel at 0 that reappears among recent files at 3 is
        ' updated in place to RecentExcel at 3.
        Dim join = From t In dst
                   Join s In lst On t.GetHashCode Equals s.GetHashCode
                   Select e = (t, s)
        [join].ToList.ForEach(Sub(e As (t As WorkbookListItem, s As WorkbookListItem))
                              If (e.Item1.Grp <> e.Item2.Grp) OrElse (e.Item1.Idx <> e.Item2.Idx) Then
                                e.Item1.Grp = e.Item2.Grp
                                e.Item1.Idx = e.Item2.Idx
                                Changed = True
                              End If
                            End Sub)
      Catch ex As Exception
        TT("Wpf.WorkbookList", $"Refresh ex: {ex.Message}")
      End Try
      If (Changed) Then RaiseEvent Changed()
    End Sub

    Public Shared Function Find(sFullName As String, wb As Excel.Workbook, ByRef dbg As String) As WorkbookListItem
      Dim itm As WorkbookListItem = Nothing

      ' These placeholders differ, so without OneDrive both key comparisons below fail and only
      ' the exact full-name match remains.
      Dim sKey As String = "nofile"
      Dim sFullKey As String = "nofull"
      Dim sKeyStripped As String = "nofile"
      Dim sFullKeyStripped As String = "nofull"
      If ExcelOneDrive.HasOneDrive Then
        sKey = ExcelOneDrive.GetOneDriveKeyPath(sFullName, True)
        sFullKey = ExcelOneDrive.GetOneDriveKeyPath(wb.FullName, True)
        sKeyStripped = ExcelOneDrive.GetOneDriveKeyPath(sFullName, False)
        sFullKeyStripped = ExcelOneDrive.GetOneDriveKeyPath(wb.FullName, False)
      End If

      ' Tries the exact full name, then the OneDrive key, then the stripped key, searching
      ' OpenExcel items alone.
      If (sFullName = wb.FullName) Then
        itm = WorkbookList.Where(Function(e) (e.Grp = WorkbookListGroup.OpenExcel) AndAlso (e.FullName.Equals(wb.FullName, StringComparison.OrdinalIgnoreCase))).FirstOrDefault
      ElseIf sKey.Equals(sFullKey, StringComparison.OrdinalIgnoreCase) Then
        itm = WorkbookList.Where(Function(e) (e.Grp = WorkbookListGroup.OpenExcel) AndAlso (e.Key.Equals(sFullKey, StringComparison.OrdinalIgnoreCase))).FirstOrDefault
      ElseIf sKeyStripped.Equals(sFullKeyStripped, StringComparison.OrdinalIgnoreCase) Then
        itm = WorkbookList.Where(Function(e) (e.Grp = WorkbookListGroup.OpenExcel) AndAlso (e.KeyStripped.Equals(sFullKeyStripped, StringComparison.OrdinalIgnoreCase))).FirstOrDefault
      End If
      ' dbg is written only on failure; on success the caller's value is left as it was.
      If (itm Is Nothing) Then dbg = "ListItem not found"
      Return itm
    End Function

#End Region

#Region " Private Methods "

    Private Shared Function CurrentList() As List(Of WorkbookListItem)
      Dim lItems As New List(Of WorkbookListItem)

      Dim lOpen As New List(Of WorkbookListItem)
      Dim lRecent As New List(Of WorkbookListItem)
      Try
        Dim lOpenFiles As List(Of String) = OpenFiles()
        lOpen = lOpenFiles.Select(Function(f, i) New WorkbookListItem(WorkbookListGroup.OpenExcel, i, f)).ToList
      Catch ex As Exception
        TT("Wpf.WorkbookList", $"CurrentList.OpenFiles ex: {ex.Message}")
      End Try

      Try
        Dim lRecentFiles As List(Of String) = RecentFiles()
        ' Recent items start at Idx 0 and are renumbered below. A failure in either source leaves
        ' that list empty while the other still loads.
        lRecent = lRecentFiles.Select(Function(f) New WorkbookListItem(WorkbookListGroup.RecentExcel, 0, f)).ToList
      Catch ex As Exception
        TT("Wpf.WorkbookList", $"CurrentList.RecentFiles ex: {ex.Message}")
      End Try

      Try
        lItems = lOpen.ToList
        Dim i As Integer = lItems.Count
        ' Drops recent entries whose Key equals an open one and groups the rest by KeyStripped so
        ' that variants of one file sit together. Within a group, entries are ordered by Key and
        ' numbered on from the open count, so with three open workbooks the first recent entry
        ' gets Idx 3. Skipped entries take no index.
        For Each recentList As IGrouping(Of String, WorkbookListItem) In lRecent.Except(lOpen).GroupBy(Function(e) e.KeyStripped)
          For Each item As WorkbookListItem In recentList.OrderBy(Function(e) e.Key)
            If item.FullName.StartsWith("https://outlook.") Then Continue For
            item.Idx = i
            lItems.Add(item)
            i = i + 1
          Next
        Next
        Return lItems
      Catch ex As Exception
        TT("Wpf.WorkbookList", $"CurrentList.Merge ex: {ex.Message} {lOpen.Count}{lRecent.Count}")
        Return lItems ' at least sidebar works, wth partial info
      End Try
    End Function

    Private Shared Function OpenFiles() As List(Of String)
      Dim lst As New List(Of String)
      If My.Globals.xl IsNot Nothing Then
        For Each wb As Excel.Workbook In My.Globals.xl.Workbooks
          ' Cases are tested in order. Personal.* workbooks hit an empty case and are skipped, and
          ' saved workbooks add their full path. Unsaved ones add their template path, falling
          ' back to the bare name when it is blank or unreadable.
          Select Case True
            Case wb.Name.StartsWith("Personal.", StringComparison.OrdinalIgnoreCase)
            Case wb.Path.Length > 0
              lst.Add(wb.FullName)
            Case Else
              Try
                Dim sTemplate As String = DirectCast(DirectCast(wb.BuiltinDocumentProperties("Template"), Office.DocumentProperty).Value, String)
                If Not String.IsNullOrWhiteSpace(sTemplate) Then
                  lst.Add(sTemplate)
                Else
                  lst.Add(wb.Name)
                End If
              Catch ex As Exception
                lst.Add(wb.Name)
              End Try
          End Select
        Next
      End If
      ' Sorted by file name alone, so folders do not affect the order of open items.
      Return lst.OrderBy(Function(f) System.IO.Path.GetFileName(f)).ToList
    End Function

    Private Shared Function RecentFiles() As List(Of String)
      ' Returns each recent entry's Path in collection order, or an empty list when My.Globals.xl
      ' is Nothing.
      Return If(My.Globals.xl IsNot Nothing, My.Globals.xl.RecentFiles.Cast(Of Excel.RecentFile).Select(Function(rf) rf.Path).ToList, New List(Of String))
    End Function

#End Region

  End Class

End Namespace
