' Stand-in for Microsoft.Office.Interop.Excel Font, Interior, Borders/Border (cell formats written to
' and read from the ClosedXML styles, or kept on a named Style), plus Comment with its Shape/TextFrame
' drawing objects (kept in memory, there is no screen) and Hyperlinks.
Imports ClosedXML.Excel
Imports CX = ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Friend Module Format
        Private ReadOnly HAligns As New Dictionary(Of XlHAlign, XLAlignmentHorizontalValues) From {
            {XlHAlign.xlHAlignCenter, XLAlignmentHorizontalValues.Center}, {XlHAlign.xlHAlignCenterAcrossSelection, XLAlignmentHorizontalValues.CenterContinuous},
            {XlHAlign.xlHAlignDistributed, XLAlignmentHorizontalValues.Distributed}, {XlHAlign.xlHAlignFill, XLAlignmentHorizontalValues.Fill},
            {XlHAlign.xlHAlignJustify, XLAlignmentHorizontalValues.Justify}, {XlHAlign.xlHAlignLeft, XLAlignmentHorizontalValues.Left},
            {XlHAlign.xlHAlignRight, XLAlignmentHorizontalValues.Right}, {XlHAlign.xlHAlignGeneral, XLAlignmentHorizontalValues.General}}

        Private ReadOnly VAligns As New Dictionary(Of XlVAlign, XLAlignmentVerticalValues) From {
            {XlVAlign.xlVAlignTop, XLAlignmentVerticalValues.Top}, {XlVAlign.xlVAlignCenter, XLAlignmentVerticalValues.Center},
            {XlVAlign.xlVAlignDistributed, XLAlignmentVerticalValues.Distributed}, {XlVAlign.xlVAlignJustify, XLAlignmentVerticalValues.Justify},
            {XlVAlign.xlVAlignBottom, XLAlignmentVerticalValues.Bottom}}

        Friend Function FromH(h As XLAlignmentHorizontalValues) As XlHAlign
            Return HAligns.First(Function(p) p.Value = h).Key
        End Function

        Friend Function ToH(h As Integer) As XLAlignmentHorizontalValues
            If Not HAligns.ContainsKey(CType(h, XlHAlign)) Then Throw XL.ComError("Unable to set the HorizontalAlignment property of the Range class")
            Return HAligns(CType(h, XlHAlign))
        End Function

        Friend Function FromV(v As XLAlignmentVerticalValues) As XlVAlign
            Return VAligns.First(Function(p) p.Value = v).Key
        End Function

        Friend Function ToV(v As Integer) As XLAlignmentVerticalValues
            If Not VAligns.ContainsKey(CType(v, XlVAlign)) Then Throw XL.ComError("Unable to set the VerticalAlignment property of the Range class")
            Return VAligns(CType(v, XlVAlign))
        End Function

        Friend Function LineStyleOf(b As XLBorderStyleValues) As Integer
            Select Case b
                Case XLBorderStyleValues.None : Return XlLineStyle.xlLineStyleNone
                Case XLBorderStyleValues.Dashed, XLBorderStyleValues.MediumDashed : Return XlLineStyle.xlDash
                Case XLBorderStyleValues.Dotted : Return XlLineStyle.xlDot
                Case XLBorderStyleValues.Double : Return XlLineStyle.xlDouble
                Case XLBorderStyleValues.DashDot, XLBorderStyleValues.MediumDashDot : Return XlLineStyle.xlDashDot
                Case XLBorderStyleValues.DashDotDot, XLBorderStyleValues.MediumDashDotDot : Return XlLineStyle.xlDashDotDot
                Case XLBorderStyleValues.SlantDashDot : Return XlLineStyle.xlSlantDashDot
                Case Else : Return XlLineStyle.xlContinuous
            End Select
        End Function

        Friend Function WeightOf(b As XLBorderStyleValues) As Integer
            Select Case b
                Case XLBorderStyleValues.Hair : Return XlBorderWeight.xlHairline
                Case XLBorderStyleValues.Medium, XLBorderStyleValues.MediumDashed, XLBorderStyleValues.MediumDashDot, XLBorderStyleValues.MediumDashDotDot, XLBorderStyleValues.SlantDashDot : Return XlBorderWeight.xlMedium
                Case XLBorderStyleValues.Thick : Return XlBorderWeight.xlThick
                Case Else : Return XlBorderWeight.xlThin
            End Select
        End Function

        Friend Function BorderOf(lineStyle As Integer, weight As Integer) As XLBorderStyleValues
            Dim medium = weight = XlBorderWeight.xlMedium OrElse weight = XlBorderWeight.xlThick
            Select Case lineStyle
                Case XlLineStyle.xlLineStyleNone : Return XLBorderStyleValues.None
                Case XlLineStyle.xlDash : Return If(medium, XLBorderStyleValues.MediumDashed, XLBorderStyleValues.Dashed)
                Case XlLineStyle.xlDot : Return XLBorderStyleValues.Dotted
                Case XlLineStyle.xlDouble : Return XLBorderStyleValues.Double
                Case XlLineStyle.xlDashDot : Return If(medium, XLBorderStyleValues.MediumDashDot, XLBorderStyleValues.DashDot)
                Case XlLineStyle.xlDashDotDot : Return If(medium, XLBorderStyleValues.MediumDashDotDot, XLBorderStyleValues.DashDotDot)
                Case XlLineStyle.xlSlantDashDot : Return XLBorderStyleValues.SlantDashDot
                Case Else
                    Select Case weight
                        Case XlBorderWeight.xlHairline : Return XLBorderStyleValues.Hair
                        Case XlBorderWeight.xlMedium : Return XLBorderStyleValues.Medium
                        Case XlBorderWeight.xlThick : Return XLBorderStyleValues.Thick
                        Case Else : Return XLBorderStyleValues.Thin
                    End Select
            End Select
        End Function
    End Module

    ''' <summary>A format object either on a range's cells or, without a range, kept as settings (of a Style or comment text).</summary>
    Public MustInherit Class FormatBase
        Friend ReadOnly Rng As Range
        Friend ReadOnly Store As Dictionary(Of String, Object)
        Friend Sub New(rng As Range, store As Dictionary(Of String, Object))
            Me.Rng = rng
            Me.Store = If(store, New Dictionary(Of String, Object))
        End Sub
        Protected ReadOnly Property Wb As XLWorkbook
            Get
                Return Rng.Sheet.Book.X
            End Get
        End Property
        Protected Function Stored(key As String, dflt As Object) As Object
            Dim v As Object = Nothing
            Return If(Store.TryGetValue(key, v), v, dflt)
        End Function
        Protected Function GetVal(key As String, dflt As Object, f As Func(Of IXLCell, Object)) As Object
            If Rng Is Nothing Then Return Stored(key, dflt)
            Return Rng.Uniform(f)
        End Function
        Protected Sub SetVal(key As String, value As Object, a As Action(Of IXLStyle))
            If Rng Is Nothing Then
                Store(key) = value
            Else
                Rng.ForEachStyle(a)
            End If
        End Sub
        Public ReadOnly Property Application As Application
            Get
                Return Rng?.Application
            End Get
        End Property
    End Class

    Public Class Font
        Inherits FormatBase
        Friend Sub New(rng As Range, Optional store As Dictionary(Of String, Object) = Nothing)
            MyBase.New(rng, store)
        End Sub

        Public Property Name As Object
            Get
                Return GetVal("Name", "Calibri", Function(c) c.Style.Font.FontName)
            End Get
            Set(value As Object)
                SetVal("Name", value, Sub(s) s.Font.FontName = CStr(value))
            End Set
        End Property

        Public Property Size As Object
            Get
                Return GetVal("Size", 11.0, Function(c) c.Style.Font.FontSize)
            End Get
            Set(value As Object)
                SetVal("Size", value, Sub(s) s.Font.FontSize = CDbl(value))
            End Set
        End Property

        Public Property Bold As Object
            Get
                Return GetVal("Bold", False, Function(c) c.Style.Font.Bold)
            End Get
            Set(value As Object)
                SetVal("Bold", value, Sub(s) s.Font.Bold = CBool(value))
            End Set
        End Property

        Public Property Italic As Object
            Get
                Return GetVal("Italic", False, Function(c) c.Style.Font.Italic)
            End Get
            Set(value As Object)
                SetVal("Italic", value, Sub(s) s.Font.Italic = CBool(value))
            End Set
        End Property

        Public Property Color As Object
            Get
                Return GetVal("Color", 0, Function(c) XL.FromXL(c.Style.Font.FontColor, Wb, 0))
            End Get
            Set(value As Object)
                SetVal("Color", value, Sub(s) s.Font.FontColor = XL.ToXL(value))
            End Set
        End Property

        ''' <summary>Automatic (-4105) when the font colour is the default, else the palette index.</summary>
        Public Property ColorIndex As Object
            Get
                Return GetVal("ColorIndex", XlColorIndex.xlColorIndexAutomatic, Function(c)
                                                                                   Dim fc = c.Style.Font.FontColor
                                                                                   If fc Is Nothing OrElse Not fc.HasValue OrElse (fc.ColorType = XLColorType.Indexed AndAlso fc.Indexed = 64) Then Return CInt(XlColorIndex.xlColorIndexAutomatic)
                                                                                   If fc.ColorType = XLColorType.Indexed AndAlso fc.Indexed >= 8 AndAlso fc.Indexed < 64 Then Return fc.Indexed - 7
                                                                                   Return XL.ColorIndexOf(XL.FromXL(fc, Wb, 0))
                                                                               End Function)
            End Get
            Set(value As Object)
                Dim i = CInt(value)
                SetVal("ColorIndex", value, Sub(s) s.Font.FontColor = If(i < 0, XLColor.FromIndex(64), XL.FromColorIndex(i)))
            End Set
        End Property

        ''' <summary>Throws when the colour is no theme colour (as Excel does).</summary>
        Public Property ThemeColor As Object
            Get
                If Rng Is Nothing Then Return Stored("ThemeColor", 2)
                Dim fc = Rng.Sheet.X.Cell(Rng.Row, Rng.Column).Style.Font.FontColor
                If fc.ColorType <> XLColorType.Theme Then Throw XL.ComError("Unable to get the ThemeColor property of the Font class")
                Return XL.FromTheme(fc.ThemeColor)
            End Get
            Set(value As Object)
                SetVal("ThemeColor", value, Sub(s) s.Font.FontColor = XLColor.FromTheme(XL.ToTheme(CInt(value))))
            End Set
        End Property

        Public Property TintAndShade As Object
            Get
                Return GetVal("TintAndShade", 0.0, Function(c) If(c.Style.Font.FontColor.ColorType = XLColorType.Theme, c.Style.Font.FontColor.ThemeTint, 0.0))
            End Get
            Set(value As Object)
                SetVal("TintAndShade", value, Sub(s)
                                                  If s.Font.FontColor.ColorType = XLColorType.Theme Then s.Font.FontColor = XLColor.FromTheme(s.Font.FontColor.ThemeColor, CDbl(value))
                                              End Sub)
            End Set
        End Property

        ''' <summary>
        ''' Kept only in the store, so the cells' font is never changed. In Excel, setting the major
        ''' or minor theme font switches the font to that theme font.
        ''' </summary>
        Public Property ThemeFont As Object
            Get
                Return Stored("ThemeFont", XlThemeFont.xlThemeFontNone)
            End Get
            Set(value As Object)
                Store("ThemeFont") = value
            End Set
        End Property

        ''' <summary>
        ''' Reads back True or False and writes only a single underline. Excel instead returns and
        ''' takes its underline-style numbers (-4142 for none, 2 for single, -4119 for double). So a
        ''' double underline set here comes out single, and code comparing the result with those
        ''' numbers gets Booleans.
        ''' </summary>
        Public Property Underline As Object
            Get
                Return GetVal("Underline", False, Function(c) c.Style.Font.Underline <> XLFontUnderlineValues.None)
            End Get
            Set(value As Object)
                SetVal("Underline", value, Sub(s) s.Font.Underline = If(CBool(value <> 0 AndAlso value <> -4142), XLFontUnderlineValues.Single, XLFontUnderlineValues.None))
            End Set
        End Property
    End Class

    Public Class Interior
        Inherits FormatBase
        Friend Sub New(rng As Range, Optional store As Dictionary(Of String, Object) = Nothing)
            MyBase.New(rng, store)
        End Sub

        Private Shared Function HasFill(c As IXLCell) As Boolean
            Return c.Style.Fill.PatternType <> XLFillPatternValues.None
        End Function

        ''' <summary>White (16777215) when there is no fill.</summary>
        Public Property Color As Object
            Get
                Return GetVal("Color", 16777215, Function(c) If(HasFill(c), XL.FromXL(c.Style.Fill.BackgroundColor, Wb, 16777215), 16777215))
            End Get
            Set(value As Object)
                SetVal("Color", value, Sub(s) s.Fill.SetPatternType(XLFillPatternValues.Solid).Fill.BackgroundColor = XL.ToXL(value))
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return GetVal("ColorIndex", XlColorIndex.xlColorIndexNone, Function(c)
                                                                              If Not HasFill(c) Then Return CInt(XlColorIndex.xlColorIndexNone)
                                                                              Dim fc = c.Style.Fill.BackgroundColor
                                                                              If fc.ColorType = XLColorType.Indexed AndAlso fc.Indexed >= 8 AndAlso fc.Indexed < 64 Then Return fc.Indexed - 7
                                                                              Return XL.ColorIndexOf(XL.FromXL(fc, Wb, 16777215))
                                                                          End Function)
            End Get
            Set(value As Object)
                Dim i = CInt(value)
                SetVal("ColorIndex", value, Sub(s)
                                                If i < 0 Then
                                                    s.Fill.PatternType = XLFillPatternValues.None
                                                Else
                                                    s.Fill.SetPatternType(XLFillPatternValues.Solid).Fill.BackgroundColor = XL.FromColorIndex(i)
                                                End If
                                            End Sub)
            End Set
        End Property

        Public Property ThemeColor As Object
            Get
                If Rng Is Nothing Then Return Stored("ThemeColor", 2)
                Dim c = Rng.Sheet.X.Cell(Rng.Row, Rng.Column)
                If Not HasFill(c) OrElse c.Style.Fill.BackgroundColor.ColorType <> XLColorType.Theme Then Throw XL.ComError("Unable to get the ThemeColor property of the Interior class")
                Return XL.FromTheme(c.Style.Fill.BackgroundColor.ThemeColor)
            End Get
            Set(value As Object)
                SetVal("ThemeColor", value, Sub(s) s.Fill.SetPatternType(XLFillPatternValues.Solid).Fill.BackgroundColor = XLColor.FromTheme(XL.ToTheme(CInt(value))))
            End Set
        End Property

        Public Property TintAndShade As Object
            Get
                Return GetVal("TintAndShade", 0.0, Function(c) If(HasFill(c) AndAlso c.Style.Fill.BackgroundColor.ColorType = XLColorType.Theme, c.Style.Fill.BackgroundColor.ThemeTint, 0.0))
            End Get
            Set(value As Object)
                SetVal("TintAndShade", value, Sub(s)
                                                  If s.Fill.BackgroundColor.ColorType = XLColorType.Theme Then s.Fill.BackgroundColor = XLColor.FromTheme(s.Fill.BackgroundColor.ThemeColor, CDbl(value))
                                              End Sub)
            End Set
        End Property

        ''' <summary>
        ''' Only two states exist here: any fill reads as xlSolid, and setting any value but xlNone
        ''' gives a solid fill. Excel, by contrast, keeps patterns such as gray shadings and
        ''' crosshatches and reports them back.
        ''' </summary>
        Public Property Pattern As Object
            Get
                Return GetVal("Pattern", Constants.xlNone, Function(c) If(HasFill(c), CInt(Constants.xlSolid), CInt(Constants.xlNone)))
            End Get
            Set(value As Object)
                SetVal("Pattern", value, Sub(s) s.Fill.PatternType = If(CInt(value) = Constants.xlNone, XLFillPatternValues.None, XLFillPatternValues.Solid))
            End Set
        End Property
    End Class

    ''' <summary>All edges of the cells; mixed settings read as DBNull.</summary>
    Public Class Borders
        Inherits FormatBase
        Implements IEnumerable
        Private Shared ReadOnly Edges As XlBordersIndex() = {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight}

        Friend Sub New(rng As Range, Optional store As Dictionary(Of String, Object) = Nothing)
            MyBase.New(rng, store)
        End Sub

        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border(Rng, Index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return 4
            End Get
        End Property

        Private Function AllEdges(f As Func(Of Border, Object)) As Object
            Dim vals = Edges.Select(Function(e) f(New Border(Rng, e))).ToList()
            If vals.Any(Function(v) TypeOf v Is DBNull) Then Return DBNull.Value
            Return If(vals.Distinct().Count() = 1, vals(0), DBNull.Value)
        End Function

        Public Property LineStyle As Object
            Get
                If Rng Is Nothing Then Return Stored("LineStyle", XlLineStyle.xlLineStyleNone)
                Return AllEdges(Function(b) b.LineStyle)
            End Get
            Set(value As Object)
                If Rng Is Nothing Then Store("LineStyle") = value : Return
                Dim st = Format.BorderOf(CInt(value), XlBorderWeight.xlThin)
                Rng.ForEachStyle(Sub(s)
                                     s.Border.LeftBorder = st : s.Border.RightBorder = st : s.Border.TopBorder = st : s.Border.BottomBorder = st
                                 End Sub)
            End Set
        End Property

        Public Property Weight As Object
            Get
                If Rng Is Nothing Then Return Stored("Weight", XlBorderWeight.xlThin)
                Return AllEdges(Function(b) b.Weight)
            End Get
            Set(value As Object)
                If Rng Is Nothing Then Store("Weight") = value : Return
                For Each e In Edges
                    Item(e).Weight = value
                Next
            End Set
        End Property

        Public Property Color As Object
            Get
                If Rng Is Nothing Then Return Stored("Color", 0)
                Return AllEdges(Function(b) b.Color)
            End Get
            Set(value As Object)
                If Rng Is Nothing Then Store("Color") = value : Return
                For Each e In Edges
                    Item(e).Color = value
                Next
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                If Rng Is Nothing Then Return Stored("ColorIndex", XlColorIndex.xlColorIndexAutomatic)
                Return AllEdges(Function(b) b.ColorIndex)
            End Get
            Set(value As Object)
                If Rng Is Nothing Then Store("ColorIndex") = value : Return
                For Each e In Edges
                    Item(e).ColorIndex = value
                Next
            End Set
        End Property

        Public Property ThemeColor As Object
            Get
                If Rng Is Nothing Then Return Stored("ThemeColor", 1)
                Return Item(XlBordersIndex.xlEdgeTop).ThemeColor
            End Get
            Set(value As Object)
                If Rng Is Nothing Then Store("ThemeColor") = value : Return
                For Each e In Edges
                    Item(e).ThemeColor = value
                Next
            End Set
        End Property

        ''' <summary>
        ''' Both the getter and the setter only use the store, so on a range the value read back is
        ''' whatever was last set here (0.0 at first) and the cells' border colours never change. In
        ''' Excel, by contrast, TintAndShade lightens or darkens the border colour.
        ''' </summary>
        Public Property TintAndShade As Object
            Get
                Return Stored("TintAndShade", 0.0)
            End Get
            Set(value As Object)
                Store("TintAndShade") = value
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Edges.Select(Function(e) New Border(Rng, e)).GetEnumerator()
        End Function
    End Class

    ''' <summary>One edge of a range: the top edge is the top border of its first row's cells, and so on.</summary>
    Public Class Border
        Private ReadOnly _rng As Range
        Private ReadOnly _edge As XlBordersIndex
        Friend Sub New(rng As Range, edge As XlBordersIndex)
            _rng = rng
            _edge = edge
        End Sub

        ''' <summary>
        ''' Walks at most 256 cells along the edge (C1 to C1+255, or R1 to R1+255), so on a longer
        ''' range the rest of the edge is neither read nor formatted, unlike Excel, which borders
        ''' the whole edge. For example, the top edge of A1:Z1 (26 cells) is fully covered, while
        ''' the left edge of rows 1 to 300 stops at row 256.
        ''' </summary>
        Private Iterator Function EdgeCells() As IEnumerable(Of IXLCell)
            Dim b = _rng.First, ws = _rng.Sheet.X
            Select Case _edge
                Case XlBordersIndex.xlEdgeTop : For c = b.C1 To Math.Min(b.C2, b.C1 + 255) : Yield ws.Cell(b.R1, c) : Next
                Case XlBordersIndex.xlEdgeBottom : For c = b.C1 To Math.Min(b.C2, b.C1 + 255) : Yield ws.Cell(b.R2, c) : Next
                Case XlBordersIndex.xlEdgeLeft : For r = b.R1 To Math.Min(b.R2, b.R1 + 255) : Yield ws.Cell(r, b.C1) : Next
                Case XlBordersIndex.xlEdgeRight : For r = b.R1 To Math.Min(b.R2, b.R1 + 255) : Yield ws.Cell(r, b.C2) : Next
            End Select
        End Function

        Private Function Side(c As IXLCell) As XLBorderStyleValues
            Select Case _edge
                Case XlBordersIndex.xlEdgeTop : Return c.Style.Border.TopBorder
                Case XlBordersIndex.xlEdgeBottom : Return c.Style.Border.BottomBorder
                Case XlBordersIndex.xlEdgeLeft : Return c.Style.Border.LeftBorder
                Case XlBordersIndex.xlEdgeRight : Return c.Style.Border.RightBorder
            End Select
            Return XLBorderStyleValues.None
        End Function

        Private Function SideColor(c As IXLCell) As XLColor
            Select Case _edge
                Case XlBordersIndex.xlEdgeTop : Return c.Style.Border.TopBorderColor
                Case XlBordersIndex.xlEdgeBottom : Return c.Style.Border.BottomBorderColor
                Case XlBordersIndex.xlEdgeLeft : Return c.Style.Border.LeftBorderColor
                Case Else : Return c.Style.Border.RightBorderColor
            End Select
        End Function

        Private Sub SetSide(st As XLBorderStyleValues?, col As XLColor)
            For Each c In EdgeCells()
                Select Case _edge
                    Case XlBordersIndex.xlEdgeTop
                        If st.HasValue Then c.Style.Border.TopBorder = st.Value
                        If col IsNot Nothing Then c.Style.Border.TopBorderColor = col
                    Case XlBordersIndex.xlEdgeBottom
                        If st.HasValue Then c.Style.Border.BottomBorder = st.Value
                        If col IsNot Nothing Then c.Style.Border.BottomBorderColor = col
                    Case XlBordersIndex.xlEdgeLeft
                        If st.HasValue Then c.Style.Border.LeftBorder = st.Value
                        If col IsNot Nothing Then c.Style.Border.LeftBorderColor = col
                    Case XlBordersIndex.xlEdgeRight
                        If st.HasValue Then c.Style.Border.RightBorder = st.Value
                        If col IsNot Nothing Then c.Style.Border.RightBorderColor = col
                End Select
            Next
            _rng.Sheet.Book.Saved = False
        End Sub

        Private Function Same(f As Func(Of IXLCell, Object)) As Object
            Dim vals = EdgeCells().Select(f).Distinct().ToList()
            Return If(vals.Count = 1, vals(0), DBNull.Value)
        End Function

        Public Property LineStyle As Object
            Get
                Return Same(Function(c) Format.LineStyleOf(Side(c)))
            End Get
            Set(value As Object)
                Dim w = Weight
                SetSide(Format.BorderOf(CInt(value), If(TypeOf w Is DBNull, XlBorderWeight.xlThin, CInt(w))), Nothing)
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return Same(Function(c) Format.WeightOf(Side(c)))
            End Get
            Set(value As Object)
                Dim ls = LineStyle
                Dim lsi = If(TypeOf ls Is DBNull OrElse CInt(ls) = XlLineStyle.xlLineStyleNone, XlLineStyle.xlContinuous, CInt(ls))
                SetSide(Format.BorderOf(lsi, CInt(value)), Nothing)
            End Set
        End Property

        Public Property Color As Object
            Get
                Return Same(Function(c) XL.FromXL(SideColor(c), _rng.Sheet.Book.X, 0))
            End Get
            Set(value As Object)
                SetSide(Nothing, XL.ToXL(value))
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return Same(Function(c)
                                Dim col = SideColor(c)
                                If col Is Nothing OrElse Not col.HasValue OrElse (col.ColorType = XLColorType.Indexed AndAlso col.Indexed = 64) Then Return CInt(XlColorIndex.xlColorIndexAutomatic)
                                Return XL.ColorIndexOf(XL.FromXL(col, _rng.Sheet.Book.X, 0))
                            End Function)
            End Get
            Set(value As Object)
                SetSide(Nothing, If(CInt(value) < 0, XLColor.FromIndex(64), XL.FromColorIndex(CInt(value))))
            End Set
        End Property

        Public Property ThemeColor As Object
            Get
                Dim col = SideColor(_rng.Sheet.X.Cell(_rng.Row, _rng.Column))
                If col.ColorType <> XLColorType.Theme Then Throw XL.ComError("Unable to get the ThemeColor property of the Border class")
                Return XL.FromTheme(col.ThemeColor)
            End Get
            Set(value As Object)
                SetSide(Nothing, XLColor.FromTheme(XL.ToTheme(CInt(value))))
            End Set
        End Property

        ''' <summary>
        ''' A plain value on this Border object that never touches the cells and is lost with the
        ''' object. In Excel it lightens or darkens the edge's colour.
        ''' </summary>
        Public Property TintAndShade As Object = 0.0
    End Class

    ''' <summary>A cell's note, read from and written to the ClosedXML comment; its drawing settings are kept in memory.</summary>
    Public Class Comment
        Private ReadOnly _sheet As Worksheet
        Private ReadOnly _r, _c As Integer
        Friend Sub New(sheet As Worksheet, r As Integer, c As Integer)
            _sheet = sheet : _r = r : _c = c
        End Sub
        Friend ReadOnly Property X As IXLComment
            Get
                Return _sheet.X.Cell(_r, _c).GetComment()
            End Get
        End Property
        Public Function Text(Optional Txt As Object = Nothing, Optional Start As Object = Nothing, Optional Overwrite As Object = Nothing) As String
            If Not XL.IsMissing(Txt) Then
                Dim old = X.Text
                Dim s = CStr(Txt)
                Dim st = If(XL.IsMissing(Start), 1, CInt(Start))
                Dim ow = XL.IsMissing(Overwrite) OrElse CBool(Overwrite)
                Dim nw As String
                If XL.IsMissing(Start) Then
                    nw = s
                ElseIf ow Then
                    nw = old.Substring(0, Math.Min(st - 1, old.Length)) & s
                Else
                    nw = old.Insert(Math.Min(st - 1, old.Length), s)
                End If
                X.ClearText()
                X.AddText(nw)
                _sheet.Book.Saved = False
            End If
            Return X.Text
        End Function
        Public Property Author As String
            Get
                Return X.Author
            End Get
            Set(value As String)
                X.Author = value
            End Set
        End Property
        Public Property Visible As Boolean
        Public ReadOnly Property Parent As Range
            Get
                Return New Range(_sheet, New Box(_r, _c, _r, _c))
            End Get
        End Property
        Public ReadOnly Property Shape As New Shape(Me)
        Public Sub Delete()
            _sheet.X.Cell(_r, _c).Clear(XLClearOptions.Comments)
            _sheet.Book.Saved = False
        End Sub
    End Class

    Public Class Comments
        Implements IEnumerable
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
        End Sub
        ''' <summary>
        ''' Builds fresh Comment objects on every call, each with its own Shape and a Visible of
        ''' False. So Visible and drawing settings made on comments from one enumeration are not
        ''' seen on the next, unlike Excel, where a note keeps them.
        ''' </summary>
        Private Function All() As List(Of Comment)
            Return _sheet.X.CellsUsed(XLCellsUsedOptions.Comments).Where(Function(c) c.HasComment).
                Select(Function(c) New Comment(_sheet, c.Address.RowNumber, c.Address.ColumnNumber)).ToList()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class Shape
        Friend Sub New(owner As Comment)
            TextFrame = New TextFrame(owner)
        End Sub
        Public Property Placement As XlPlacement = XlPlacement.xlMoveAndSize
        Public Property AutoShapeType As Microsoft.Office.Core.MsoAutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle
        Public ReadOnly Property Shadow As New ShadowFormat
        Public ReadOnly Property Line As New LineFormat
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property TextFrame As TextFrame
        Public Property Width As Single = 96
        Public Property Height As Single = 55
    End Class

    Public Class ShadowFormat
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
    End Class

    Public Class LineFormat
        Public Property Weight As Single = 0.75
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
    End Class

    Public Class FillFormat
        Public ReadOnly Property ForeColor As New ColorFormat
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer = &HE1FFFF
    End Class

    Public Class TextFrame
        Private ReadOnly _owner As Comment
        Private ReadOnly _font As New Dictionary(Of String, Object)
        Friend Sub New(owner As Comment)
            _owner = owner
        End Sub
        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Return New Characters(_owner, If(XL.IsMissing(Start), 1, CInt(Start)), If(XL.IsMissing(Length), -1, CInt(Length)), _font)
        End Function
        Public Property VerticalAlignment As Object = XlVAlign.xlVAlignTop
        Public Property HorizontalAlignment As Object = XlHAlign.xlHAlignLeft
        Public Property AutoSize As Boolean
    End Class

    Public Class Characters
        Private ReadOnly _owner As Comment
        Private ReadOnly _start, _length As Integer
        Friend Sub New(owner As Comment, start As Integer, length As Integer, font As Dictionary(Of String, Object))
            _owner = owner : _start = start : _length = length
            ' Every Characters from one TextFrame gets the same font dictionary, and this Font has
            ' no range, so its settings are only stored. No characters of the note change, and a
            ' font set on one span reads back from every other span. In Excel, Characters(Start,
            ' Length).Font formats just those characters.
            Me.Font = New Font(Nothing, font)
        End Sub
        Public ReadOnly Property Font As Font
        Public Property Text As String
            Get
                Dim t = _owner.X.Text
                Dim s = Math.Min(Math.Max(_start - 1, 0), t.Length)
                Return If(_length < 0, t.Substring(s), t.Substring(s, Math.Min(_length, t.Length - s)))
            End Get
            Set(value As String)
                ' Replaces the whole note text, whatever Start and Length were, whereas Excel
                ' replaces only the selected characters. For example, Characters(1, 3).Text = "Hi"
                ' on "Hello" leaves "Hi" here, where Excel gives "Hilo".
                _owner.Text(value)
            End Set
        End Property
    End Class

    ''' <summary>The hyperlinks of a sheet, or of a range's cells.</summary>
    Public Class Hyperlinks
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
        End Sub

        ''' <summary>An empty Address with a SubAddress links inside the workbook.</summary>
        Public Function Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing) As Object
            Dim a = DirectCast(Anchor, Range)
            Dim cell = _sheet.X.Cell(a.Row, a.Column)
            Dim tip = If(XL.IsMissing(ScreenTip), Nothing, CStr(ScreenTip))
            Dim link As XLHyperlink
            If String.IsNullOrEmpty(Address) Then
                link = New XLHyperlink(CStr(SubAddress).TrimStart("="c), tip)
            Else
                link = New XLHyperlink(New Uri(Address, UriKind.RelativeOrAbsolute), tip)
            End If
            cell.SetHyperlink(link)
            If Not XL.IsMissing(TextToDisplay) Then cell.Value = CStr(TextToDisplay)
            _sheet.Book.Saved = False
            Return New Hyperlink(_sheet, a.Row, a.Column)
        End Function
    End Class

    Public Class Hyperlink
        Private ReadOnly _sheet As Worksheet
        Private ReadOnly _r, _c As Integer
        Friend Sub New(sheet As Worksheet, r As Integer, c As Integer)
            _sheet = sheet : _r = r : _c = c
        End Sub
        Public ReadOnly Property Range As Range
            Get
                Return New Range(_sheet, New Box(_r, _c, _r, _c))
            End Get
        End Property
    End Class

End Namespace
