' Parses a cell or range reference, either in A1 style or in R1C1 style measured from a given base
' cell. The result is four positions with matching absolute flags, and the class can write them
' back out in either style. Any text up to and including the last "!" is kept verbatim in Ext as a
' prefix. Pos and Abs hold column then row, at indexes 0 and 1 for the first corner and at 2 and 3
' for the second corner. A position of 0 means that part is absent. Both parsers reuse one shared
' StringBuilder and empty it before parsing.
Namespace Linkers
    Friend Class RefParser
        Friend ReadOnly Ext As String = String.Empty
        Friend ReadOnly Abs(3) As Boolean
        Friend ReadOnly Pos(3) As Integer

        ''' <summary>
        ''' Shared by every instance and cleared at the start of each parse, so it only ever holds
        ''' the token currently being read.
        ''' </summary>
        Private Shared ReadOnly sb As New Text.StringBuilder(16)

        Public Sub New(ByVal [ref] As String)
            ' With no "!", LastIndexOf gives -1, so i is 0 and Ext stays empty. For "Sheet1!B2",
            ' Ext becomes "Sheet1!" and only "B2" is parsed.
            Dim i As Integer = 1 + [ref].LastIndexOf("!")
            Ext = [ref].Substring(0, i)
            [ref] = [ref].Substring(i)
            If [ref].Length = 0 Then Return
            Try
                sb.Length = 0
                ' The extra ":" acts as a sentinel so the last token is flushed by the ":" case,
                ' the same way a token before a real colon is.
                Dim quick As String = [ref] & ":"
                Dim m As Integer
                Dim hasabs As Boolean
                Dim isid As Boolean
                Dim isnum As Boolean
                ' Letters build a column and digits build a row. m is 0 for the first corner and 2
                ' after a colon, so each flush writes Pos(0 + m) for a column or Pos(1 + m) for a
                ' row.
                For Each c As Char In quick
                    Select Case c
                        Case "0"c To "9"c
                            ' The first digit after letters ends the column token. A "$" seen
                            ' before those letters makes the column absolute, and hasabs is then
                            ' cleared so the row starts relative.
                            If isid Then
                                If hasabs Then Abs(0 + m) = True
                                Pos(0 + m) = ExcelFunctions.ColumnNumber(sb.ToString)
                                isid = False : hasabs = False
                                sb.Length = 0
                            End If
                            If Not isnum Then isnum = True
                            sb.Append(c)
                        Case "A"c To "Z"c, "a"c To "z"c
                            ' A letter after digits, as in "1A", is rejected. The catch below
                            ' turns this into an unparsed reference.
                            If isnum Then Throw New Exception("9a")
                            If Not isid Then isid = True
                            sb.Append(c)
                        ' A "$" flushes any pending token and marks the next one absolute. For
                        ' "$A$1", the column is flushed with Abs(0) set, and the ":" sentinel
                        ' later flushes 1 with Abs(1) set.
                        Case "$"c
                            If isid Then
                                If hasabs Then Abs(0 + m) = True
                                Pos(0 + m) = ExcelFunctions.ColumnNumber(sb.ToString)
                                isid = False
                                sb.Length = 0
                            ElseIf isnum Then
                                If hasabs Then Abs(1 + m) = True
                                Pos(1 + m) = Integer.Parse(sb.ToString)
                                isnum = False
                                sb.Length = 0
                            End If
                            hasabs = True
                        Case ":"c
                            If isid Then
                                If hasabs Then Abs(0 + m) = True
                                Pos(0 + m) = ExcelFunctions.ColumnNumber(sb.ToString)
                                isid = False
                                sb.Length = 0
                            ElseIf isnum Then
                                If hasabs Then Abs(1 + m) = True
                                Pos(1 + m) = Integer.Parse(sb.ToString)
                                isnum = False
                                sb.Length = 0
                            End If
                            ' The colon starts the second corner, whose parts begin relative.
                            hasabs = False
                            m = 2
                        Case Else
                            Throw New Exception("?" & c)
                    End Select
                Next c
                ' Identical corners collapse to one. "B2:B2" becomes B2, and "A:A" leaves only
                ' column 1 with no row, which ToString writes back as "A:A".
                If Pos(0) = Pos(2) AndAlso Pos(1) = Pos(3) AndAlso Abs(0) = Abs(2) AndAlso Abs(1) = Abs(3) Then
                    Pos(2) = 0 : Pos(3) = 0
                    Abs(2) = False : Abs(3) = False
                End If
            Catch ex As Exception
                ' On any failure, including an Integer.Parse overflow, positions and flags are
                ' zeroed and the raw text is appended to Ext, so ToString returns the input
                ' unchanged.
                Pos = New Integer(3) {}
                Abs = New Boolean(3) {}
                Ext &= [ref]
            End Try
        End Sub
        ''' <summary>
        ''' row and col are the base cell for relative parts. Characters other than digits, "-",
        ''' brackets, R, C and ":" are skipped. This overload has no catch, so bad digits throw out
        ''' of the constructor.
        ''' </summary>
        Public Sub New(ByVal [ref] As String, ByVal row As Integer, ByVal col As Integer)
            Dim i As Integer = 1 + [ref].LastIndexOf("!")
            Ext = [ref].Substring(0, i)
            [ref] = [ref].Substring(i)
            If [ref].Length = 0 Then Return
            sb.Length = 0
            Dim quick As String = [ref] & ":"
            Dim m As Integer
            Dim hasbr, isr, isC As Boolean
            For Each c As Char In quick
                Select Case c
                    Case "-"c, "0"c To "9"c
                        sb.Append(c)
                    Case "["c
                        hasbr = True
                    Case "]"c
                        ' ignore
                    Case "R"c
                        isr = True
                    Case "C"c
                        ' A row that is bracketed or has no digits is relative. With base row 5,
                        ' "R[-1]C" gives Pos(1) = 4 and "RC" gives 5, while "R2C" stores 2 and
                        ' marks it absolute.
                        If isr AndAlso (hasbr OrElse sb.Length = 0) Then
                            Pos(1 + m) = row + If(sb.Length = 0, 0, Integer.Parse(sb.ToString))
                            isr = False : hasbr = False
                        End If
                        ' This test only fires when the bracketed or empty case above did not,
                        ' because that case clears isr.
                        If isr AndAlso sb.Length Then
                            Pos(1 + m) = Integer.Parse(sb.ToString)
                            Abs(1 + m) = True
                            isr = False
                        End If
                        sb.Clear() : isC = True
                    ' Flushes whatever is still pending: a row with no following C, as in "R2:R3",
                    ' or a column. A column is relative when bracketed or empty, so with base col
                    ' 3, "C[2]" gives 5.
                    Case ":"c
                        If isr AndAlso (hasbr OrElse sb.Length = 0) Then
                            Pos(1 + m) = row + If(sb.Length = 0, 0, Integer.Parse(sb.ToString))
                            isr = False : hasbr = False
                        ElseIf isr AndAlso sb.Length Then
                            Pos(1 + m) = Integer.Parse(sb.ToString)
                            Abs(1 + m) = True
                            isr = False
                        ElseIf isC AndAlso (hasbr OrElse sb.Length = 0) Then
                            Pos(0 + m) = col + If(sb.Length = 0, 0, Integer.Parse(sb.ToString))
                        ElseIf isC AndAlso sb.Length Then
                            Pos(0 + m) = Integer.Parse(sb.ToString)
                            Abs(0 + m) = True
                        End If
                        sb.Clear()
                        m = 2
                        hasbr = False : isr = False : isC = False
                End Select
            Next c
        End Sub
        ''' <summary>
        ''' Clones the arrays so a copy's positions can change without affecting the source.
        ''' </summary>
        Private Sub New(ByVal rp As RefParser)
            Pos = rp.Pos.Clone
            Abs = rp.Abs.Clone
            Ext = CStr(rp.Ext.Clone)
        End Sub

        Public Function Clone() As RefParser
            Return New RefParser(Me)
        End Function

        ''' <summary>
        ''' Negative positions come from relative offsets that fall before the first row or column.
        ''' A value of 0 only means the part is absent.
        ''' </summary>
        Public Function IsValid() As Boolean
            For i As Integer = 0 To 3
                If Pos(i) < 0 Then Return False
            Next i
            Return True
        End Function
        Public Overrides Function ToString() As String
            ' With no first-corner parts, as after a failed parse, Ext alone holds the reference
            ' text.
            If Pos(0) = Nothing AndAlso Pos(1) = Nothing Then
                Return Ext
            ElseIf Not IsValid() Then
                Return "#REF!"
            Else
                Dim sb As New Text.StringBuilder(Ext, 32 + Ext.Length)
                For i As Integer = 0 To 1
                    If Abs(i) AndAlso Pos(i) > 0 Then sb.Append("$"c)
                    If Pos(i) > 0 Then sb.Append(If(i Mod 2 = 0, ExcelFunctions.ColumnLetter(Pos(i)), Pos(i)))
                Next i
                If Pos(2) > 0 OrElse Pos(3) > 0 Then
                    sb.Append(":")
                    For i As Integer = 2 To 3
                        If Abs(i) AndAlso Pos(i) > 0 Then sb.Append("$"c)
                        If Pos(i) > 0 Then sb.Append(If(i Mod 2 = 0, ExcelFunctions.ColumnLetter(Pos(i)), Pos(i)))
                    Next i
                ElseIf (Pos(0) = 0) Xor (Pos(1) = 0) Then
                    Dim tmp As String = sb.ToString
                    sb.Append(":" & tmp)
                End If
                Return sb.ToString
            End If
        End Function
        ''' <summary>
        ''' Writes R1C1 text relative to the base cell. When local is set, the letters and brackets
        ''' are looked up in My.Globals.intlSeps, but ":" is not. A zero position writes nothing for
        ''' that part.
        ''' </summary>
        Public Overloads Function ToString(ByVal row As Integer, ByVal col As Integer, ByVal local As Boolean) As String
            Dim sb As New Text.StringBuilder(Ext, Ext.Length + 32)
            For i As Integer = 0 To 2 Step 2
                If Pos(1 + i) Then
                    sb.Append(If(local, My.Globals.intlSeps("R"), "R"))
                    If Abs(1 + i) Then
                        sb.Append(Pos(1 + i))
                    ElseIf Pos(1 + i) - row Then
                        sb.Append(If(local, My.Globals.intlSeps("["), "["))
                        sb.Append(Pos(1 + i) - row)
                        sb.Append(If(local, My.Globals.intlSeps("]"), "]"))
                    End If
                End If
                If Pos(0 + i) Then
                    sb.Append(If(local, My.Globals.intlSeps("C"), "C"))
                    If Abs(0 + i) Then
                        sb.Append(Pos(0 + i))
                    ElseIf Pos(0 + i) - col Then
                        sb.Append(If(local, My.Globals.intlSeps("["), "["))
                        sb.Append(Pos(0 + i) - col)
                        sb.Append(If(local, My.Globals.intlSeps("]"), "]"))
                    End If
                End If
                ' The second corner is written only if it has a part; otherwise the loop stops
                ' after the first corner.
                If i = 0 AndAlso (Pos(2) OrElse Pos(3)) Then
                    sb.Append(":")
                Else
                    Exit For
                End If
            Next i
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Two references are equal when the prefix and all four positions and flags match element
        ''' by element.
        ''' </summary>
        Public Function Equals(ByVal obj As RefParser) As Boolean
            Return Me.Ext.Equals(obj.Ext) AndAlso Me.Pos.SequenceEqual(obj.Pos) AndAlso Me.Abs.SequenceEqual(obj.Abs)
        End Function
    End Class

End Namespace
