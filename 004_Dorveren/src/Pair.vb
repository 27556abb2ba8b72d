Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' One pair of compared worksheet ranges, with its linking options (worksheet 1:1 or database
''' keys), its Results and, after a run, the map between the two sides.
''' </summary>
<ComVisible(False)>
Public Class Pair
    Inherits ObservableBase
    Implements IDisposable

    Private ReadOnly _pairs As Pairs
    Private ReadOnly _sides(1) As PairSide
    Private ReadOnly _results As Results
    Private _dbPrim As Linkers.DBKeyList
    Friend map As Linkers.MapList

    Friend Sub New(pairs As Pairs, sheet0 As String, sheet1 As String, range0 As String, range1 As String)
        _pairs = pairs
        _sides(0) = New PairSide(Me, SideID.src, sheet0)
        _sides(1) = New PairSide(Me, SideID.tgt, sheet1)
        _results = New Results(Me)
        _sides(0).RangeAddr = range0
        _sides(1).RangeAddr = range1
    End Sub

#Region " Sides "
    Default Public ReadOnly Property Item(id As SideID) As PairSide
        Get
            Return _sides(id)
        End Get
    End Property

    Public ReadOnly Property Source As PairSide
        Get
            Return _sides(0)
        End Get
    End Property

    Public ReadOnly Property Target As PairSide
        Get
            Return _sides(1)
        End Get
    End Property
#End Region

    Public ReadOnly Property Pairs As Pairs
        Get
            Return _pairs
        End Get
    End Property

    Public ReadOnly Property Project As Project
        Get
            Return _pairs.Project
        End Get
    End Property

    Public ReadOnly Property Results As Results
        Get
            Return _results
        End Get
    End Property

    ''' <summary>The 1-based number of the pair in its list; 0 once removed.</summary>
    Public ReadOnly Property IDX As Integer
        Get
            Return _pairs.IndexOf(Me) + 1
        End Get
    End Property

#Region " Options "
    Private _wsOptions As WSOptionFlag
    Public Property WSOptions As WSOptionFlag
        Get
            Return _wsOptions
        End Get
        Set(value As WSOptionFlag)
            If _wsOptions = value Then Exit Property
            _wsOptions = value
            OnPropertyChanged()
            OnPropertyChanged(NameOf(Is1on1))
        End Set
    End Property

    ''' <summary>
    ''' The key fields as their Idx values joined by ";" (DBPrim.ToString). An empty string makes
    ''' the pair a worksheet pair again.
    ''' </summary>
    Private _dbKeys As String = String.Empty
    Public Property DBKeys As String
        Get
            Return _dbKeys
        End Get
        Set(value As String)
            value = If(value, String.Empty).Trim
            If _dbKeys = value Then Exit Property
            _dbKeys = value
            ' DBPrim writes DBKeys back on each change; it is rebuilt only when it differs.
            If DBPrim.ToString <> value Then DBPrim.Build(value)
            OnPropertyChanged(NameOf(DBKeys))
            OnPropertyChanged(NameOf(IsDB))
        End Set
    End Property

    Private _dbOptions As DBOptionFlag
    Public Property DBOptions As DBOptionFlag
        Get
            Return _dbOptions
        End Get
        Set(value As DBOptionFlag)
            If _dbOptions = value Then Exit Property
            _dbOptions = value
            OnPropertyChanged()
            OnPropertyChanged(NameOf(IsDB))
        End Set
    End Property

    ''' <summary>The number of header rows given; 0 when not given (one header row).</summary>
    Private _dbRow As Integer
    Public Property DBRow As Integer
        Get
            Return _dbRow
        End Get
        Set(value As Integer)
            value = Math.Max(0, value)
            If _dbRow = value Then Exit Property
            _dbRow = value
            _sides(0).ResetFields()
            _sides(1).ResetFields()
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The header rows actually used, the larger of both sides: the field names come from the
    ''' header row the FieldBuilder picks, and the data starts below it.
    ''' </summary>
    Public ReadOnly Property DBRowFinal As Integer
        Get
            Return Math.Max(_sides(0).HeaderRows, _sides(1).HeaderRows)
        End Get
    End Property

    ''' <summary>The key fields of the source, bound to the pair's detail view.</summary>
    Public ReadOnly Property DBPrim As Linkers.DBKeyList
        Get
            If _dbPrim Is Nothing Then _dbPrim = New Linkers.DBKeyList(Me)
            Return _dbPrim
        End Get
    End Property

    Public ReadOnly Property IsDB As Boolean
        Get
            Return _dbKeys.Length > 0 OrElse _dbOptions <> DatabaseOptions.NotSet
        End Get
    End Property

    Public ReadOnly Property Is1on1 As Boolean
        Get
            Return _wsOptions <> WorksheetOptions.NotSet
        End Get
    End Property
#End Region

#Region " State "
    Public ReadOnly Property IsValid As Boolean
        Get
            If _isDisposed Then Return False
            Return _sides(0).Range IsNot Nothing AndAlso _sides(1).Range IsNot Nothing
        End Get
    End Property

    Private _isDisposed As Boolean
    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _isDisposed
        End Get
    End Property

    Public ReadOnly Property IsMapped As Boolean
        Get
            Return map IsNot Nothing
        End Get
    End Property
#End Region

    ''' <summary>Makes this pair the project's active pair and shows its sheets in their windows.</summary>
    Public Sub Activate()
        If _isDisposed Then Exit Sub
        Project.ActivePair = Me
        Dim evt As Boolean = xl IsNot Nothing AndAlso xl.EnableEvents
        Try
            If xl IsNot Nothing Then xl.EnableEvents = False
            For Each s In {SideID.tgt, SideID.src}
                Dim wnd As Excel.Window = Project.Window(s)
                Dim wks As Excel.Worksheet = _sides(s).Worksheet
                If wnd Is Nothing OrElse wks Is Nothing Then Continue For
                wnd.Activate()
                wks.Activate()
            Next
        Catch ex As Exception
        Finally
            If xl IsNot Nothing Then xl.EnableEvents = evt
        End Try
    End Sub

    Friend Sub UnloadObjects()
        _sides(0).Unload()
        _sides(1).Unload()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Exit Sub
        If Project IsNot Nothing AndAlso Project.ActivePair Is Me Then Project.ActivePair = Nothing
        Try
            _results.Clear()
        Catch ex As Exception
        End Try
        map = Nothing
        UnloadObjects()
        _isDisposed = True
    End Sub

#Region " Navigation "
    ''' <summary>
    ''' Selects the given cells on both sides (either may be Nothing). With scroll each window is
    ''' scrolled so the cell comes to its top-left; with fromResult the project remembers that it
    ''' made the selection (IsSelected), so a later user selection can reset it.
    ''' </summary>
    Public Sub SelectCells(id As SideID, srcCell As Excel.Range, tgtCell As Excel.Range, fromResult As Boolean, scroll As Boolean)
        Dim cells = {srcCell, tgtCell}
        ' The side the user looks at goes last, so its window ends active.
        Dim order = If(id = SideID.tgt, {SideID.src, SideID.tgt}, {SideID.tgt, SideID.src})
        Dim evt As Boolean = xl IsNot Nothing AndAlso xl.EnableEvents
        Try
            If xl IsNot Nothing Then xl.EnableEvents = False
            For Each s In order
                Dim cell As Excel.Range = cells(s)
                If cell Is Nothing Then Continue For
                Dim wnd As Excel.Window = Project.Window(s)
                If wnd IsNot Nothing Then wnd.Activate()
                cell.Worksheet.Activate()
                cell.Select()
                If scroll AndAlso wnd IsNot Nothing Then
                    wnd.ScrollRow = cell.Row
                    wnd.ScrollColumn = cell.Column
                End If
            Next
            Project.IsSelected = fromResult
        Catch ex As Exception
        Finally
            If xl IsNot Nothing Then xl.EnableEvents = evt
        End Try
    End Sub

    ''' <summary>The column on the other side linked to column col of side id; 0 when none.</summary>
    Public Function LocateCol(id As SideID, col As Integer) As Integer
        If map Is Nothing Then Return 0
        Return LocateLine(map.cols, col - map.colOffset(id), id, map.colOffset(1 - id))
    End Function

    ''' <summary>The row on the other side linked to row row of side id; 0 when none.</summary>
    Public Function LocateRow(id As SideID, row As Integer) As Integer
        If map Is Nothing Then Return 0
        Return LocateLine(map.rows, row - map.rowOffset(id), id, map.rowOffset(1 - id))
    End Function

    Private Shared Function LocateLine(lines As Base.LineList, pos As Integer, id As SideID, offsetOppo As Integer) As Integer
        If lines Is Nothing OrElse pos < 1 Then Return 0
        Dim ln = lines.Find(Function(l) l.IsLinked AndAlso l.len(id) > 0 AndAlso l.pos(id) <= pos AndAlso pos < l.pos(id) + l.len(id))
        If ln Is Nothing Then Return 0
        Return offsetOppo + ln.pos(1 - id) + pos - ln.pos(id)
    End Function

    ''' <summary>The result at the first cell of rng on side id, or Nothing.</summary>
    Public Function LocateResult(id As SideID, rng As Excel.Range) As IResult
        If rng Is Nothing OrElse map Is Nothing OrElse id > SideID.tgt Then Return Nothing
        Dim r As Integer = rng.Row, c As Integer = rng.Column
        For Each res In _results(ResultType.NotSet)
            ' A name has no cell of its own (its Refs is the pair's first map item).
            If res.Refs Is Nothing OrElse TypeOf res Is ResultName Then Continue For
            Dim itm = res.Refs.mapItm
            If TypeOf itm Is Linkers.LnkMapItem Then
                If res.Refs.Row(id) = r AndAlso res.Refs.Col(id) = c Then Return res
            ElseIf itm.ID = id Then
                Dim first As Integer
                If TypeOf itm Is Linkers.RowMapItem Then
                    first = res.Refs.Row(id)
                    If first <= r AndAlso r < first + Math.Max(1, itm.Len(id)) Then Return res
                Else
                    first = res.Refs.Col(id)
                    If first <= c AndAlso c < first + Math.Max(1, itm.Len(id)) Then Return res
                End If
            End If
        Next
        Return Nothing
    End Function
#End Region

#Region " Highlight colours "
    ''' <summary>
    ''' The interior colours of the cells of rng, grouped by colour (taken before an insert, so the
    ''' new cells can get the colours of their neighbour).
    ''' </summary>
    Public Function GetCachedColors(id As SideID, rng As Excel.Range) As Dictionary(Of Integer, Excel.Range())
        Dim dic As New Dictionary(Of Integer, Excel.Range())
        If rng Is Nothing Then Return dic
        For Each grp In rng.Cells.Cast(Of Excel.Range).GroupBy(Function(c) CInt(c.Interior.Color))
            dic(grp.Key) = grp.ToArray
        Next
        Return dic
    End Function

    ''' <summary>
    ''' Gives count cells beside each cached cell (moved by rowShift, colShift) its cached colour:
    ''' count columns for a column insert (rowShift 0), count rows for a row insert.
    ''' </summary>
    Public Sub SetCachedColors(id As SideID, colors As Dictionary(Of Integer, Excel.Range()), rowShift As Integer, colShift As Integer, count As Integer)
        If colors Is Nothing OrElse count < 1 Then Exit Sub
        For Each kv In colors
            For Each cell In kv.Value
                Try
                    Dim tgt As Excel.Range = cell.Offset(rowShift, colShift)
                    tgt = If(rowShift = 0, tgt.Resize(1, count), tgt.Resize(count, 1))
                    tgt.Interior.Color = kv.Key
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>Original interior colours of highlighted cells, by side and address.</summary>
    Private ReadOnly _savedColors(1) As Dictionary(Of String, Object)

    ''' <summary>Colours the cells of every result on both sides with the user's colours.</summary>
    Friend Sub Highlight()
        If _results.Status.IsHighlighted Then Exit Sub
        ' With reset, the compared ranges lose their fills first (kept for UndoHighlight).
        If Project.Settings.Highlight = HighlightType.WithReset Then
            For Each s As SideID In {SideID.src, SideID.tgt}
                Dim rng As Excel.Range = _sides(s).Range
                If rng Is Nothing Then Continue For
                If _savedColors(s) Is Nothing Then _savedColors(s) = New Dictionary(Of String, Object)
                For Each cell As Excel.Range In rng.Cells
                    If CInt(cell.Interior.ColorIndex) <> Excel.XlColorIndex.xlColorIndexNone AndAlso Not _savedColors(s).ContainsKey(cell.Address) Then _savedColors(s)(cell.Address) = cell.Interior.Color
                Next
                rng.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
            Next
        End If
        For Each res In _results(ResultType.NotSet)
            If res.Refs Is Nothing OrElse TypeOf res Is ResultName Then Continue For
            For Each s As SideID In {SideID.src, SideID.tgt}
                If TypeOf res.Refs.mapItm IsNot Linkers.LnkMapItem AndAlso res.Refs.mapItm.ID <> s Then Continue For
                Dim color = sy.Colors.GetColor(res.Type, s)
                Dim rng As Excel.Range = res.Refs.Ranges(s, True, False)
                If rng Is Nothing OrElse color Is Nothing Then Continue For
                If _savedColors(s) Is Nothing Then _savedColors(s) = New Dictionary(Of String, Object)
                ' Per cell, so a mixed block comes back as it was; Nothing stands for no fill.
                For Each cell As Excel.Range In rng.Cells
                    Dim adr As String = cell.Address
                    If _savedColors(s).ContainsKey(adr) Then Continue For
                    _savedColors(s)(adr) = If(CInt(cell.Interior.ColorIndex) = Excel.XlColorIndex.xlColorIndexNone, Nothing, cell.Interior.Color)
                Next
                rng.Interior.Color = color
            Next
        Next
        _results.Status = _results.Status Or ResultStatus.Highlighted
    End Sub

    ''' <summary>Gives the highlighted cells back their original colours.</summary>
    Public Sub UndoHighlight()
        For s As Integer = 0 To 1
            If _savedColors(s) Is Nothing Then Continue For
            Dim wks As Excel.Worksheet = _sides(s).Worksheet
            If wks IsNot Nothing Then
                For Each kv In _savedColors(s)
                    Try
                        If kv.Value Is Nothing Then
                            wks.Range(kv.Key).Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                        Else
                            wks.Range(kv.Key).Interior.Color = kv.Value
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
            _savedColors(s) = Nothing
        Next
        _results.Status = _results.Status And Not ResultStatus.Highlighted
    End Sub

    ''' <summary>
    ''' Groups (outlines) the rows and columns Settings.Outline names on both sides: rows one by
    ''' one within a linked block (a block holds equal and differing rows), missing blocks whole.
    ''' </summary>
    Friend Sub Outline(flags As OutlineFlag)
        If map Is Nothing OrElse Not flags.HasFlag(OutlineFlag.Enabled) Then Exit Sub
        If _results.Status.IsOutlined Then UndoOutline()
        For s As Integer = 0 To 1
            Dim rng As Excel.Range = _sides(s).Range
            If rng Is Nothing Then Continue For
            Dim differ As New HashSet(Of Integer)(_results(ResultType.NotSet).
                Where(Function(r) r.Refs IsNot Nothing AndAlso TypeOf r IsNot ResultName AndAlso TypeOf r.Refs.mapItm Is Linkers.LnkMapItem).
                Select(Function(r) r.Refs.Row(CType(s, SideID)) - map.rowOffset(s)))
            For Each ln As Base.Line In map.rows
                If ln.len(s) = 0 Then Continue For
                If Not ln.IsLinked Then
                    If flags.HasFlag(OutlineFlag.MissingRows) Then rng.GetRows(ln.pos(s), ln.len(s)).EntireRow.Group()
                    Continue For
                End If
                For k As Integer = ln.pos(s) To ln.pos(s) + ln.len(s) - 1
                    If flags.HasFlag(If(differ.Contains(k), OutlineFlag.DifferentRows, OutlineFlag.IdenticalRows)) Then rng.GetRows(k).EntireRow.Group()
                Next
            Next
            If flags.HasFlag(OutlineFlag.MissingCols) Then
                For Each ln As Base.Line In map.cols.Where(Function(l) Not l.IsLinked AndAlso l.len(s) > 0)
                    rng.GetCols(ln.pos(s), ln.len(s)).EntireColumn.Group()
                Next
            End If
        Next
        _results.Status = _results.Status Or ResultStatus.Outlined
    End Sub

    Public Sub UndoOutline()
        For s As Integer = 0 To 1
            Dim rng As Excel.Range = _sides(s).Range
            If rng Is Nothing Then Continue For
            Try
                rng.EntireRow.ClearOutline()
                rng.EntireColumn.ClearOutline()
            Catch ex As Exception
            End Try
        Next
        _results.Status = _results.Status And Not ResultStatus.Outlined
    End Sub
#End Region

    Private _interop As Interop.Pair
    Friend Function ToInterop() As Interop.Pair
        If _interop Is Nothing Then _interop = New Interop.Pair(Me)
        Return _interop
    End Function

    Public Overrides Function ToString() As String
        Return Source.DisplayName & " | " & Target.DisplayName
    End Function

#Region " PairSide "
    ''' <summary>One side of a pair: the sheet and the range compared on it.</summary>
    <ComVisible(False)>
    Public Class PairSide
        Inherits ObservableBase

        Private ReadOnly _pair As Pair
        Private ReadOnly _id As SideID
        Private ReadOnly _sheetName As String
        Private _rangeAddr As String = String.Empty
        Private _wks As Excel.Worksheet
        Private _range As Excel.Range
        Private _fields As List(Of Linkers.DB.DBItem)
        Private _headerRows As Integer

        Friend Sub New(pair As Pair, id As SideID, sheetName As String)
            _pair = pair
            _id = id
            _sheetName = If(sheetName, String.Empty)
        End Sub

        Public ReadOnly Property ID As SideID
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _sheetName
            End Get
        End Property

        Public ReadOnly Property SheetName As String
            Get
                Return _sheetName
            End Get
        End Property

        ''' <summary>The sheet name, with the range address when one is set.</summary>
        Public ReadOnly Property DisplayName As String
            Get
                Return If(_rangeAddr.Length = 0, _sheetName, _sheetName & "!" & _rangeAddr)
            End Get
        End Property

        ''' <summary>
        ''' Never Nothing; empty means the sheet's used range. The setter throws on an address the
        ''' sheet cannot resolve; Nothing (a cancelled input) leaves it as it is.
        ''' </summary>
        Public Property RangeAddr As String
            Get
                Return _rangeAddr
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                value = value.Trim.Replace("$", "")
                If value.Length > 0 AndAlso Worksheet IsNot Nothing Then
                    Dim rng As Excel.Range = Worksheet.Range(value)
                    value = rng.Address(False, False)
                End If
                If value = _rangeAddr Then Exit Property
                _rangeAddr = value
                ResetRange()
                OnPropertyChanged()
                OnPropertyChanged(NameOf(DisplayName))
                OnPropertyChanged(NameOf(Range))
            End Set
        End Property

        Public ReadOnly Property Worksheet As Excel.Worksheet
            Get
                If _wks.IsNada Then
                    _wks = Nothing
                    Dim wkb As Excel.Workbook = _pair.Project?.Files(_id).Workbook
                    If wkb.IsNada OrElse _sheetName.Length = 0 Then Return Nothing
                    _wks = wkb.Worksheets.Cast(Of Excel.Worksheet).FirstOrDefault(Function(w) w.Name.Equals(_sheetName, StringComparison.OrdinalIgnoreCase))
                End If
                Return _wks
            End Get
        End Property

        ''' <summary>The compared range: RangeAddr on the sheet, or its used range.</summary>
        Public ReadOnly Property Range As Excel.Range
            Get
                If _range Is Nothing Then
                    Dim wks = Worksheet
                    If wks Is Nothing Then Return Nothing
                    _range = If(_rangeAddr.Length = 0, UsedRangeData(wks), wks.Range(_rangeAddr))
                End If
                Return _range
            End Get
        End Property

        Public ReadOnly Property ProtectionStatus As ProtectionStatus
            Get
                Dim wks = Worksheet
                If wks Is Nothing Then Return ProtectionStatus.NotProtected
                If wks.ProtectContents Then Return ProtectionStatus.IsProtected
                Return If(_unprotected, ProtectionStatus.IsUnprotected, ProtectionStatus.NotProtected)
            End Get
        End Property

        Private _unprotected As Boolean
        ''' <summary>Unprotects the sheet with one of the passwords; True when it is now unprotected.</summary>
        Friend Function Unprotect(passwords As IEnumerable(Of String)) As Boolean
            Dim wks = Worksheet
            If wks Is Nothing OrElse Not wks.ProtectContents Then Return True
            For Each pw In passwords
                Try
                    wks.Unprotect(pw)
                Catch ex As Exception
                End Try
                If Not wks.ProtectContents Then
                    _unprotected = True
                    OnPropertyChanged(NameOf(ProtectionStatus))
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>The database fields of the range's header rows (DBRow, at least one).</summary>
        Public ReadOnly Property DBFields As List(Of Linkers.DB.DBItem)
            Get
                If _fields Is Nothing Then
                    Dim rng = Range
                    If rng Is Nothing Then Return Nothing
                    Dim fb As New Linkers.DB.FieldBuilder(rng.GetRows(1, Math.Min(rng.Rows.Count, Math.Max(1, _pair.DBRow))))
                    _fields = fb.GetFields()
                    _headerRows = fb.useR + 1
                End If
                Return _fields
            End Get
        End Property

        Friend ReadOnly Property HeaderRows As Integer
            Get
                If DBFields Is Nothing Then Return Math.Max(1, _pair.DBRow)
                Return _headerRows
            End Get
        End Property

        Friend Sub ResetFields()
            _fields = Nothing
        End Sub

        Private Sub ResetRange()
            _range = Nothing
            _fields = Nothing
        End Sub

        ''' <summary>Reads the range again (after columns of it were deleted).</summary>
        Public Sub RangeReset()
            ResetRange()
            OnPropertyChanged(NameOf(Range))
        End Sub

        ''' <summary>
        ''' Widens the range to cover block (inserted columns or rows), keeps and returns it.
        ''' </summary>
        Public Function RangeAdjust(block As Excel.Range) As Excel.Range
            Dim rng = Range
            If block Is Nothing Then Return rng
            If rng Is Nothing Then
                _range = block
                Return block
            End If
            Dim r0 = Math.Min(rng.Row, block.Row), c0 = Math.Min(rng.Column, block.Column)
            Dim r1 = Math.Max(rng.Row + rng.Rows.Count, block.Row + block.Rows.Count) - 1
            Dim c1 = Math.Max(rng.Column + rng.Columns.Count, block.Column + block.Columns.Count) - 1
            Dim wks As Excel.Worksheet = rng.Worksheet
            _range = wks.Range(wks.Cells(r0, c0), wks.Cells(r1, c1))
            If _rangeAddr.Length > 0 Then _rangeAddr = _range.Address(False, False)
            Return _range
        End Function

        Friend Sub Unload()
            _wks = Nothing
            ResetRange()
        End Sub

    End Class
#End Region

#Region " NameSide "
    ''' <summary>One side of a defined name (workbook-global or local to the pair's sheet).</summary>
    <ComVisible(False)>
    Public Class NameSide

        Private ReadOnly _name As String
        Private ReadOnly _refersTo As String

        Friend Sub New(nm As Excel.Name)
            _name = nm.Name
            _refersTo = CStr(nm.RefersTo)
        End Sub

        ''' <summary>A global name has no sheet prefix ("Sheet1!Total" is local).</summary>
        Public ReadOnly Property IsGlobal As Boolean
            Get
                Return Not _name.Contains("!")
            End Get
        End Property

        Public ReadOnly Property NameShort As String
            Get
                Return _name.Substring(_name.LastIndexOf("!"c) + 1)
            End Get
        End Property

        Public ReadOnly Property RefA1 As String
            Get
                Return _refersTo
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _name
        End Function

    End Class
#End Region

End Class
