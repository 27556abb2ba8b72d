' Holds one cell-level difference between a mapped source and target worksheet position: a source
' side, a target side, the range pair and an update status. The constructors decide what each side
' displays. Filter decides whether the difference stays visible under the current settings,
' returning True to keep it. DoUpdate and DoMerge copy content, comment or format from one side to
' the other through the map item and record success or failure in the status flags. The detail
' functions split the two values into text edits for the report and the grid.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Dorveren.Base
Imports Excel = Microsoft.Office.Interop.Excel

<ComVisible(False), Serializable()> _
Public Class ResultDiff
  Inherits ObservableBase : Implements IResult

  Private _Source As ResultSide
  Private _Target As ResultSide
  Private _Refs As RefPair
  Private _Type As ResultType
  ''' <summary>
  ''' Starts at its default value and is changed only by DoUpdate and DoMerge through SetFlag.
  ''' </summary>
  Private _Status As ResultStatus

#Region " Constructors "
  ''' <summary>
  ''' For DifferentContent, each side shows its formula text when that side is a formula and its
  ''' value otherwise. For DifferentValue, each side shows the computed value and keeps the formula
  ''' flag.
  ''' </summary>
  Friend Sub New(ByVal map As Linkers.MapItem, ByVal rowPos As Integer, ByVal colPos As Integer _
               , ByVal type As ResultType, ByVal srcFml As Object, ByVal tgtFml As Object _
               , ByVal srcVal As Object, ByVal tgtVal As Object _
               , ByVal srcIsFormula As Boolean, ByVal tgtIsFormula As Boolean)
    _Refs = New RefPair(map, rowPos, colPos)
    _Type = type
    Select Case type
      Case ResultType.DifferentContent
        If IsEql(srcVal, tgtVal) Then
          If srcIsFormula Then PrependEql(srcFml)
          If tgtIsFormula Then PrependEql(tgtFml)
        End If
        _Source = New ResultSource(Me, If(srcIsFormula, srcFml, srcVal), srcIsFormula)
        _Target = New ResultTarget(Me, If(tgtIsFormula, tgtFml, tgtVal), tgtIsFormula)

      Case ResultType.DifferentValue
        _Source = New ResultSource(Me, srcVal, srcIsFormula)
        _Target = New ResultTarget(Me, tgtVal, tgtIsFormula)
    End Select
  End Sub

  ''' <summary>
  ''' Builds both sides from plain values with IsFormula False on each.
  ''' </summary>
  Friend Sub New(ByVal map As Linkers.MapItem, ByVal rowPos As Integer, ByVal colPos As Integer _
               , ByVal type As ResultType, ByVal src As Object, ByVal tgt As Object)
    _Refs = New RefPair(map, rowPos, colPos)
    _Type = type
    _Source = New ResultSource(Me, src, False)
    _Target = New ResultTarget(Me, tgt, False)
  End Sub

  ''' <summary>
  ''' Two Nothings count as equal and a single Nothing as unequal. Otherwise Object.Equals decides,
  ''' so a boxed Double 1.0 and a boxed Integer 1 are not equal.
  ''' </summary>
  Private Shared Function IsEql(ByVal s As Object, ByVal t As Object) As Boolean
    Return (s Is Nothing AndAlso t Is Nothing) OrElse (s IsNot Nothing AndAlso t IsNot Nothing AndAlso s.Equals(t))
  End Function

  ''' <summary>
  ''' Only strings change. A leading "=" is replaced by syIDEQL, so "=A1" becomes syIDEQL &amp;
  ''' "A1"; text without "=" gets the marker in front. The call relies on late binding because f is
  ''' typed Object.
  ''' </summary>
  Private Shared Sub PrependEql(ByRef f As Object)
    If TypeOf f Is String Then
      If f.StartsWith("=") Then
        f = syIDEQL & f.Substring(1)
      Else
        f = syIDEQL & f
      End If
    End If
  End Sub
#End Region

#Region " Properties "
  Public ReadOnly Property Source() As ResultSide Implements IResult.Source
    Get
      Return _Source
    End Get
  End Property

  Public ReadOnly Property Target() As ResultSide Implements IResult.Target
    Get
      Return _Target
    End Get
  End Property

  Public ReadOnly Property ID() As SideID Implements IResult.ID
    Get
      ' Always SideID.lnk. DoSelect passes it on, and ToString prints it.
      Return SideID.lnk
    End Get
  End Property

  Public ReadOnly Property Refs() As RefPair Implements IResult.Refs
    Get
      Return _Refs
    End Get
  End Property

  Public ReadOnly Property Type() As ResultType Implements IResult.Type
    Get
      Return _Type
    End Get
  End Property

  Public ReadOnly Property Status() As ResultStatus Implements IResult.Status
    Get
      Return _Status
    End Get
  End Property

  Public ReadOnly Property Count() As Integer Implements IResult.Count
    Get
      ' A single cell pair, so the count is fixed at 1.
      Return 1
    End Get
  End Property
#End Region

#Region " Functions "
  Public Sub DoSelect() Implements IResult.DoSelect
    With _Refs
      ' Selects the source and target ranges together through the sheet pair that owns this map
      ' item.
      .mapItm.lst.pair.SelectCells(ID _
                                 , .Ranges(SideID.src, False, False) _
                                 , .Ranges(SideID.tgt, False, False) _
                                 , True, False)
    End With
  End Sub

  Public Sub DoUpdate(ByVal idTo As SideID) Implements IResult.DoUpdate
    ' A result whose status already reports an update is not applied again.
    If _Status.IsUpdated() Then Exit Sub

    With _Refs
      ' Each branch copies from the opposite side into idTo. The map item's Boolean return chooses
      ' between the Updated and UpdateError flag for that side. Types other than these three
      ' change nothing.
      Select Case Type
        Case ResultType.DifferentContent
          If idTo = SideID.tgt Then
            If .mapItm.UpdateFormula(.Ranges(SideID.src, False, False) _
                                   , .Ranges(SideID.tgt, False, False) _
                                   , idTo, False) Then
              _Status.SetFlag(ResultStatus.UpdatedTgt, True)
            Else
              _Status.SetFlag(ResultStatus.UpdateErrorTgt, True)
            End If
            ' Tells bound views that the target side's state has changed.
            OnPropertyChanged("Target")
          Else
            If .mapItm.UpdateFormula(.Ranges(SideID.tgt, False, False) _
                                   , .Ranges(SideID.src, False, False) _
                                   , idTo, False) Then
              _Status.SetFlag(ResultStatus.UpdatedSrc, True)
            Else
              _Status.SetFlag(ResultStatus.UpdateErrorSrc, True)
            End If
            OnPropertyChanged("Source")
          End If

        Case ResultType.DifferentComment
          If idTo = SideID.tgt Then
            If .mapItm.UpdateComment(.Ranges(SideID.src, False, False) _
                                   , .Ranges(SideID.tgt, False, False)) Then
              _Status.SetFlag(ResultStatus.UpdatedTgt, True)
            Else
              _Status.SetFlag(ResultStatus.UpdateErrorTgt, True)
            End If
            OnPropertyChanged("Target")
          Else
            If .mapItm.UpdateComment(.Ranges(SideID.tgt, False, False) _
                                   , .Ranges(SideID.src, False, False)) Then
              _Status.SetFlag(ResultStatus.UpdatedSrc, True)
            Else
              _Status.SetFlag(ResultStatus.UpdateErrorSrc, True)
            End If
            OnPropertyChanged("Source")
          End If

        Case ResultType.DifferentFormat
          If idTo = SideID.tgt Then
            If .mapItm.UpdateFormat(.Ranges(SideID.src, False, False) _
                                  , .Ranges(SideID.tgt, False, False)) Then
              _Status.SetFlag(ResultStatus.UpdatedTgt, True)
            Else
              _Status.SetFlag(ResultStatus.UpdateErrorTgt, True)
            End If
            OnPropertyChanged("Target")
          Else
            If .mapItm.UpdateFormat(.Ranges(SideID.tgt, False, False) _
                                  , .Ranges(SideID.src, False, False)) Then
              _Status.SetFlag(ResultStatus.UpdatedSrc, True)
            Else
              _Status.SetFlag(ResultStatus.UpdateErrorSrc, True)
            End If
            OnPropertyChanged("Source")
          End If
      End Select
    End With
  End Sub

  Friend Sub DoMerge(ByVal idTo As SideID)
    ' Same guard and flag logic as DoUpdate, but only for DifferentContent and without raising
    ' PropertyChanged.
    If _Status.IsUpdated() Then Exit Sub

    With _Refs
      Select Case Type
        Case ResultType.DifferentContent
          If idTo = SideID.tgt Then
            If .mapItm.MergeFormula(.Ranges(SideID.src, False, False) _
                                  , .Ranges(SideID.tgt, False, False) _
                                  , idTo, False) Then
              _Status.SetFlag(ResultStatus.UpdatedTgt, True)
            Else
              _Status.SetFlag(ResultStatus.UpdateErrorTgt, True)
            End If
          Else
            If .mapItm.MergeFormula(.Ranges(SideID.tgt, False, False) _
                                  , .Ranges(SideID.src, False, False) _
                                  , idTo, False) Then
              _Status.SetFlag(ResultStatus.UpdatedSrc, True)
            Else
              _Status.SetFlag(ResultStatus.UpdateErrorSrc, True)
            End If
          End If
      End Select
    End With
  End Sub

  Public Shadows Function ToString() As String Implements IResult.ToString
    ' Type is printed as 8 hex digits in a 9-wide field. Addresses appear as "source|target"
    ' (source right-aligned, target left-aligned in 16 columns), values as "source:target" in
    ' 20-wide left-aligned fields, with tab separators.
    Return String.Format("Type{1,9:x8}{2,2}{0}{3,16}|{4,-16}{0}{5,-20}:{6,-20}" _
                        , vbTab, CInt(Type), CInt(ID), Source.Adr, Target.Adr, Source.Val, Target.Val)
  End Function
#End Region

#Region " Filtering "
  ''' <summary>
  ''' Returns True to keep the result and False to hide it. Checks run in order and the first
  ''' matching rule hides the result. Any exception keeps it.
  ''' </summary>
  Public Function Filter(ByVal s As Settings) As Boolean Implements IResult.Filter
    Try
      If Not s.FilterIsActive Then Return True

      ' Comment and format differences are never hidden.
      If Type = ResultType.DifferentComment Then Return True
      If Type = ResultType.DifferentFormat Then Return True

      ' Formulas hides results where both sides are formulas; Constants hides those where neither
      ' side is.
      If s.Filters.HasFlag(FilterFlag.Formulas) AndAlso Source.IsFormula AndAlso Target.IsFormula Then Return False
      If s.Filters.HasFlag(FilterFlag.Constants) AndAlso _
         Not Source.IsFormula AndAlso Not Target.IsFormula Then
        Return False
      End If

      With Refs
        ' Hidden rows and columns are looked up by the source-side position only.
        If s.Filters.HasFlag(FilterFlag.HiddenCols) AndAlso .mapItm.lst.pair.Results.HiddenCols.Contains(.Col(SideID.src)) Then Return False
        If s.Filters.HasFlag(FilterFlag.HiddenRows) AndAlso .mapItm.lst.pair.Results.HiddenRows.Contains(.Row(SideID.src, False)) Then Return False
      End With

      Dim vs As Object = Source.Value
      Dim vt As Object = Target.Value
      ' Decimals become Double so the numeric and tolerance checks below see a single numeric
      ' type.
      If TypeOf vs Is Decimal Then vs = Convert.ToDouble(vs)
      If TypeOf vt Is Decimal Then vt = Convert.ToDouble(vt)

      ' Hides DifferentContent results whose sides carry the equal-value marker added by the
      ' constructor.
      If s.Filters.HasFlag(FilterFlag.SameValues) AndAlso Type = ResultType.DifferentContent AndAlso _
         ((TypeOf vs Is String AndAlso CType(vs, String).StartsWith(syIDEQL)) OrElse _
          (TypeOf vt Is String AndAlso CType(vt, String).StartsWith(syIDEQL))) Then
        Return False
      End If
      If s.Filters.HasFlag(FilterFlag.DiffValues) AndAlso Type = ResultType.DifferentValue Then Return False

      ' Exactly one side is Nothing. An empty string (Datatype) or a whitespace-only string
      ' (StringSpace) against Nothing is hidden.
      If (vs Is Nothing) Xor (vt Is Nothing) Then
        If TypeOf vs Is String AndAlso vt Is Nothing Then
          If s.Filters.HasFlag(FilterFlag.Datatype) AndAlso (vs = String.Empty) Then Return False
          If s.Filters.HasFlag(FilterFlag.StringSpace) AndAlso _
             Regex.Replace(vs, "\s", "", RegexOptions.Multiline).Length = 0 Then Return False
        ElseIf TypeOf vt Is String AndAlso vs Is Nothing Then
          If s.Filters.HasFlag(FilterFlag.Datatype) AndAlso (vt = String.Empty) Then Return False
          If s.Filters.HasFlag(FilterFlag.StringSpace) AndAlso _
             Regex.Replace(vt, "\s", "", RegexOptions.Multiline).Length = 0 Then Return False
        End If

        ' Equivalents are consulted here only if some entry has exactly one empty side, since only
        ' such an entry can pair a value with an empty cell.
        If s.Equivalents.Any(Function(f) String.IsNullOrEmpty(f.ValueA) Xor String.IsNullOrEmpty(f.ValueB)) Then
          If IsEquivalent(s.Equivalents, vs, vt) Then Return False
        End If

        Return True
      End If

      ' Both sides are text. With StringCase, "Abc" against "aBC" is hidden.
      If TypeOf vs Is String AndAlso TypeOf vt Is String Then
        If s.Filters.HasFlag(FilterFlag.StringCase) _
        AndAlso String.Compare(CType(vs, String), CType(vt, String), True) = 0 Then Return False
        If s.Filters.HasFlag(FilterFlag.SameValues) AndAlso _
           (CType(vs, String).StartsWith(syIDEQL) OrElse _
            CType(vt, String).StartsWith(syIDEQL)) Then Return False
        ' Whitespace is stripped from both strings before comparing, case-insensitively when
        ' StringCase is set. Each FilterPattern character is then removed and the strings compared
        ' again. For example, with pattern "-", "12-34" and "1234" match.
        If s.Filters.HasFlag(FilterFlag.StringSpace) Then
          Dim s1 As String = Regex.Replace(CType(vs, String), "\s", "", RegexOptions.Multiline)
          Dim s2 As String = Regex.Replace(CType(vt, String), "\s", "", RegexOptions.Multiline)
          If String.Compare(s1, s2, s.Filters.HasFlag(FilterFlag.StringCase)) = 0 Then Return False
          If s.FilterPattern.Length > 0 Then
            For Each c As Char In s.FilterPattern.ToCharArray()
              If s1.Contains(c) Then s1 = s1.Replace(c, "")
              If s2.Contains(c) Then s2 = s2.Replace(c, "")
            Next
            If String.Compare(s1, s2, s.Filters.HasFlag(FilterFlag.StringCase)) = 0 Then Return False
          End If
        End If

      ElseIf TypeOf vs Is Double AndAlso TypeOf vt Is Double Then
        ' Values within 1e-12 are hidden only if their string forms also match.
        If Math.Abs(vt - vs) <= 0.000000000001 AndAlso
           StrComp(vt, vs) = 0 Then Return False
        If s.FilterTolerance > 0.0# Then
          Dim vsm As Decimal
          Dim vmt As Decimal
          Dim abs As Decimal
          Dim tol As Decimal
          Dim ref As Decimal
          ' Conversion to Decimal fails for values outside its range. The tolerance test is then
          ' skipped and only equivalents are checked.
          Try
            vsm = Convert.ToDecimal(vs)
            vmt = Convert.ToDecimal(vt)
            Dim ft As Decimal = Convert.ToDecimal(s.FilterTolerance)
            abs = Math.Abs(vmt - vsm)
            tol = Math.Abs(ft)
            ref = Math.Abs(ft * vsm)
          Catch ex As Exception
            GoTo CHECK_EQUIVALENTS
          End Try
          ' Relative mode applies only to tolerances up to 1. For example, with tolerance 0.01,
          ' 200 against 201.5 gives a difference of 1.5 within 2, so it is hidden. A tolerance
          ' above 1 falls back to an absolute comparison.
          If s.Filters.HasFlag(FilterFlag.RelativeTolerance) AndAlso s.FilterTolerance <= 1.0# Then
            If abs <= ref Then Return False
          Else
            If abs <= tol Then Return False
          End If
        End If

      ElseIf vs.GetType IsNot vt.GetType _
      AndAlso s.Filters.HasFlag(FilterFlag.Datatype) Then
        ' Mixed types under Datatype: first compared as strings, so the Double 5 and the text "5"
        ' match.
        If String.Compare(vs, vt) = 0 Then Return False
        ' One side is a date. The other side is read as an OLE Automation date if Double or parsed
        ' if String, then compared.
        If (TypeOf vt Is DateTime) Xor (TypeOf vs Is DateTime) Then
          Try
            Dim dts As Date
            Dim dmt As Date
            If TypeOf vs Is DateTime Then
              dts = CType(vs, DateTime)
              If TypeOf vt Is Double Then
                dmt = DateTime.FromOADate(CType(vt, Double))
              ElseIf TypeOf vt Is String Then
                DateTime.TryParse(CType(vt, String), dmt)
              End If
            ElseIf TypeOf vt Is DateTime Then
              dmt = CType(vt, DateTime)
              If TypeOf vs Is Double Then
                dts = DateTime.FromOADate(CType(vs, Double))
              ElseIf TypeOf vs Is String Then
                DateTime.TryParse(CType(vs, String), dts)
              End If
            End If
            If dts.Equals(dmt) Then Return False
          Catch ex As Exception
          End Try

        ElseIf (TypeOf vs Is Double AndAlso TypeOf vt Is String) Then
          Dim dmt As DateTime
          If DateTime.TryParse(CType(vt, String), dmt) Then
            Try
              Dim dts As DateTime = DateTime.FromOADate(CType(vs, Double))
              If dts.Equals(dmt) Then Return False
              ' A Double between 0 and 1 holds only a time of day. A parsed time-only string
              ' carries today's date, so a matching time on today's date counts as equal.
              If vs > 0 AndAlso vs < 1 Then
                If dts.TimeOfDay.Equals(dmt.TimeOfDay) AndAlso _
                   dmt.Date.Equals(Today) Then
                  Return False
                End If
              End If
            Catch ex As Exception
            End Try
          End If
        ElseIf (TypeOf vs Is String AndAlso TypeOf vt Is Double) Then
          Dim dts As DateTime
          If DateTime.TryParse(CType(vs, String), dts) Then
            Try
              Dim dmt As DateTime = DateTime.FromOADate(CType(vt, Double))
              If dmt.Equals(dts) Then Return False
              If vt > 0 AndAlso vt < 1 Then
                If dmt.TimeOfDay.Equals(dts.TimeOfDay) AndAlso _
                   dts.Date.Equals(Today) Then
                  Return False
                End If
              End If
            Catch ex As Exception
            End Try
          End If
        ElseIf ((TypeOf vs Is Boolean) AndAlso (TypeOf vt Is Double)) Xor _
               ((TypeOf vs Is Double) AndAlso (TypeOf vt Is Boolean)) Then
          Try
            ' A Boolean converts to -1 or 0 and the Double is rounded to Integer. After Abs, True
            ' matches 1.0 or -1.0 and False matches 0.
            Dim bts As Integer = Math.Abs(CType(vs, Integer))
            Dim bmt As Integer = Math.Abs(CType(vt, Integer))
            If bts.Equals(bmt) Then Return False
          Catch ex As Exception
          End Try
        End If
      End If

CHECK_EQUIVALENTS:
      ' Final check against the user's equivalence list, also reached when the Decimal conversion
      ' fails.
      If IsEquivalent(s.Equivalents, vs, vt) Then Return False

    Catch ex As Exception
    End Try
    Return True
  End Function

  ''' <summary>
  ''' An empty list or an exception while building or looking up the pair gives False.
  ''' </summary>
  Public Function IsEquivalent(ByVal e As Equivalents, ByVal vs As Object, ByVal vt As Object) As Boolean
    If e.Count <> 0 Then
      Try
        Dim eq As New Equivalent(vs, vt)
        Return e.Contains(eq)
      Catch ex As Exception
      End Try
    End If
    Return False
  End Function

#Region " Details "
  Public Function GetDetailsForReport() As String
    ' Entire highlighting applies only to content or value results with text on both sides, and
    ' only when the report setting is on.
    Dim e As Boolean = ((Type = ResultType.DifferentContent) OrElse (Type = ResultType.DifferentValue)) AndAlso _
                        Source.DataType = DataType.Text AndAlso Target.DataType = DataType.Text AndAlso _
                        My.Settings.ReportHighlightDiffs_Entire

    ' The default ";" means no character ranges on either side.
    Dim s As String = Chr(59)
    Dim d As TextEdit() = GetDetails()
    ' Ranges are written only when there are several edits and either entire highlighting applies
    ' or some text is shared.
    If d.Length > 1 Then
      If e OrElse d.Any(Function(i) i.Opr = EditOperator.Equal) Then
        Dim a(1) As String
        a(0) = ""
        a(1) = ""

        ' Positions are 1-based. Deletes advance the source position, inserts the target position,
        ' and equal text advances both.
        Dim p(1) As Integer
        p(0) = 1
        p(1) = 1

        Dim c As Integer
        For Each itm As TextEdit In d
          c = itm.Txt.Length
          Select Case itm.Opr
            Case EditOperator.Equal
              p(0) += c
              p(1) += c

            Case EditOperator.Delete
              a(0) += CStr(p(0)) & "," & CStr(c) & " "
              p(0) += c

            Case EditOperator.Insert
              a(1) += CStr(p(1)) & "," & CStr(c) & " "
              p(1) += c
          End Select
        Next
        ' Produces "source ranges;target ranges" with space-separated "start,length" pairs. For
        ' example, Equal "ab", Delete "c" and Insert "d" give "3,1;3,1".
        s = Trim(a(0)) & Chr(59) & Trim(a(1))
      End If
    End If

    Return s
  End Function

  Friend Function GetDetails() As TextEdit()
    Select Case _Type
      Case ResultType.DifferentContent, ResultType.DifferentValue
        ' The comparisons evaluate left to right, so this is (True <> True) = (types differ),
        ' which is True only when both sides have the same data type.
        If True <> True = (Source.DataType <> Target.DataType) Then
          If True = (Source.DataType = DataType.Text) Then
            ' Text is compared case-sensitively and dates case-insensitively. Formulas are
            ' compared together with their ranges.
            Return GetTxtDetails(Source.Val, Target.Val, True)
          ElseIf True = (Source.DataType = DataType.Date) Then
            Return GetTxtDetails(Source.Val, Target.Val, False)
          ElseIf True = (Source.DataType = DataType.Formula) Then
            Return GetFmlDetails(Source.Val, Target.Val, _
                                 _Refs.Ranges(SideID.src, False, False), _Refs.Ranges(SideID.tgt, False, False))
          End If
        End If

        ' Mixed or other data types are shown as a whole replacement: delete the source value,
        ' insert the target value.
        Return GetEntireDiff(Source.Val, Target.Val)
    End Select

    Return Nothing
  End Function

  Private Shared Function GetTxtDetails(ByVal srcTxt As String, ByVal tgtTxt As String _
                                        , ByVal chkCase As Boolean) As TextEdit()
    Return Differencing.TxtComparer.Details(srcTxt, tgtTxt, chkCase)
  End Function

  Private Shared Function GetFmlDetails(ByVal srcFml As String, ByVal tgtFml As String _
                                       , ByVal srcRange As Excel.Range, ByVal tgtRange As Excel.Range) As TextEdit()
    Return Differencing.FmlComparer.Details(srcFml, tgtFml, srcRange, tgtRange)
  End Function

  Private Shared Function GetEntireDiff(ByVal srcVal As String, ByVal tgtVal As String) As TextEdit()
    Return New TextEdit() {New TextEdit(EditOperator.Delete, srcVal) _
                         , New TextEdit(EditOperator.Insert, tgtVal)}
  End Function

  Friend Function GetDetailsForGrid(ByRef isShifted As Boolean, ByRef isError As Boolean) As TextEdit()()
    Dim result As TextEdit()()
    Select Case _Type
      Case ResultType.DifferentContent, ResultType.DifferentValue
        ' Each branch returns two edit arrays, one per side. Only the formula comparer receives
        ' isShifted and isError, which it can set; the other branches leave them unchanged.
        Select Case True
          Case (Source.DataType = DataType.Formula) OrElse (Target.DataType = DataType.Formula)
            result = Differencing.FmlComparer.DetailsArray(Source.Val, Target.Val _
                                            , Refs.Ranges(SideID.src, False, False), Refs.Ranges(SideID.tgt, False, False) _
                                            , Refs.mapItm.lst, isShifted, isError)
          Case (Source.DataType = DataType.Text) AndAlso (Target.DataType = DataType.Text)
            result = Differencing.TxtComparer.DetailsArray(Source.Val, Target.Val, True)
          Case (Source.DataType = DataType.Date) AndAlso (Target.DataType = DataType.Date)
            result = Differencing.TxtComparer.DetailsArray(Source.Val, Target.Val, False)
          Case Else
            ' Fallback for mixed or non-text types: one edit per side covering the whole value.
            result = New TextEdit()() {New TextEdit() {New TextEdit(EditOperator.Delete, Source.Val)} _
                                     , New TextEdit() {New TextEdit(EditOperator.Insert, Target.Val)}}
        End Select
      Case Else
        result = Nothing
    End Select
    Return result
  End Function
#End Region
#End Region

End Class
