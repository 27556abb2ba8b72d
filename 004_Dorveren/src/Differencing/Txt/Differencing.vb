' Collapses a token diff into runs and replays it as Equal, Delete and Insert entries. The
' DiffResult constructor stores the source and target arrays and the edit list, then Fold at once
' joins each unchanged stretch and each edited stretch into one string and re-indexes the edits
' onto those runs. Diffs then walks the re-indexed edits. Snake only holds a length, a Type value
' and begin/end pairs for X and Y.
Namespace Differencing.Txt
	<System.Runtime.InteropServices.ComVisible(False)> _
	Class DiffResult
		Dim _Source() As System.String
		ReadOnly Property Source() As System.String()
			Get
				Return _Source
			End Get
		End Property

		Dim _Target() As System.String
		ReadOnly Property Target() As System.String()
			Get
				Return _Target
			End Get
		End Property

		Dim _Edits As System.Collections.Generic.IList(Of DiffEdit)
		ReadOnly Property Edits() As System.Collections.Generic.IList(Of DiffEdit)
			Get
				Return _Edits
			End Get
		End Property
		''' <summary>
		''' Afterwards Source, Target and Edits return the arrays built by Fold, not the arguments
		''' passed in. The edits must be in ascending order and must not overlap, or the runs will
		''' not line up.
		''' </summary>
		Sub New(ByVal src() As System.String, ByVal tgt() As System.String, ByVal edt As System.Collections.Generic.IList(Of DiffEdit))
			_Source = src
			_Target = tgt
			_Edits = edt
			Fold()
		End Sub
		''' <summary>
		''' src_tgt_reg counts the elements already consumed on each side. Example: source a,b,c,d
		''' and target a,x,y,d with one edit at 1,1 of length 2,2 fold to a|bc|d and a|xy|d.
		''' </summary>
		Private Sub Fold()
			Dim lSrc As System.Collections.Generic.List(Of System.String) = New System.Collections.Generic.List(Of System.String)
			Dim lTgt As System.Collections.Generic.List(Of System.String) = New System.Collections.Generic.List(Of System.String)
			Dim lEdits As System.Collections.Generic.List(Of DiffEdit) = New System.Collections.Generic.List(Of DiffEdit)
			Dim src_tgt_reg As New DuoInt
			Dim src_tgt_fld As New DuoInt
			For Each e As DiffEdit In _Edits
				src_tgt_fld.Src = e.Pos.Src - src_tgt_reg.Src
				src_tgt_fld.Tgt = e.Pos.Tgt - src_tgt_reg.Tgt
				If src_tgt_fld.Src > 0 Then
					lSrc.Add(System.String.Join(System.String.Empty, _Source, src_tgt_reg.Src, src_tgt_fld.Src))
					src_tgt_reg.Src += src_tgt_fld.Src
				End If
				If src_tgt_fld.Tgt > 0 Then
					lTgt.Add(System.String.Join(System.String.Empty, _Target, src_tgt_reg.Tgt, src_tgt_fld.Tgt))
					src_tgt_reg.Tgt += src_tgt_fld.Tgt
				End If
				' The new edit points at the next folded entry on each side and caps its length at
				' 1, because the edited run below becomes a single entry; a side of length 0 stays
				' 0.
				lEdits.Add(New DiffEdit(lSrc.Count, System.Math.Min(e.Len.Src, 1), lTgt.Count, System.Math.Min(e.Len.Tgt, 1)))
				If e.Len.Src > 0 Then
					lSrc.Add(System.String.Join(System.String.Empty, _Source, e.Pos.Src, e.Len.Src))
					src_tgt_reg.Src += e.Len.Src
				End If
				If e.Len.Tgt > 0 Then
					lTgt.Add(System.String.Join(System.String.Empty, _Target, e.Pos.Tgt, e.Len.Tgt))
					src_tgt_reg.Tgt += e.Len.Tgt
				End If
			Next
			' Whatever follows the last edit becomes one unchanged run per side.
			src_tgt_fld.Src = _Source.Length - src_tgt_reg.Src
			src_tgt_fld.Tgt = _Target.Length - src_tgt_reg.Tgt
			If src_tgt_fld.Src > 0 Then
				lSrc.Add(System.String.Join(System.String.Empty, _Source, src_tgt_reg.Src, src_tgt_fld.Src))
			End If
			If src_tgt_fld.Tgt > 0 Then
				lTgt.Add(System.String.Join(System.String.Empty, _Target, src_tgt_reg.Tgt, src_tgt_fld.Tgt))
			End If
			_Source = lSrc.ToArray
			_Target = lTgt.ToArray
			_Edits = lEdits.ToArray
		End Sub
		''' <summary>
		''' Pos counts the target entries emitted so far, and Equal entries are taken from the
		''' target. Example: an edit at target position 2 with source length 1 and target length 0,
		''' reached with Pos 0, yields two Equal entries and then one Delete.
		''' </summary>
		Public Iterator Function Diffs() As System.Collections.Generic.IEnumerable(Of Diff)
			Dim Pos As Integer = 0
			For Each e As DiffEdit In _Edits
				For j As Integer = 0 To e.Pos.Tgt - Pos - 1
					Yield New Diff(Operation.Equal, _Target(Pos))
					Pos += 1
				Next
				For j As Integer = 0 To System.Math.Min(e.Len.Src, e.Len.Tgt) - 1
					Yield New Diff(Operation.Delete, _Source(j + e.Pos.Src))
				Next
				For j As Integer = 0 To System.Math.Min(e.Len.Src, e.Len.Tgt) - 1
					Yield New Diff(Operation.Insert, _Target(j + e.Pos.Tgt))
					Pos += 1
				Next
				If e.Len.Src > e.Len.Tgt Then
					For j As Integer = System.Math.Min(e.Len.Src, e.Len.Tgt) To e.Len.Src - 1
						Yield New Diff(Operation.Delete, _Source(j + e.Pos.Src))
					Next
				Else
					For j As Integer = System.Math.Min(e.Len.Src, e.Len.Tgt) To e.Len.Tgt - 1
						Yield New Diff(Operation.Insert, _Target(j + e.Pos.Tgt))
						Pos += 1
					Next
				End If
			Next
			For i As Integer = Pos To _Target.Length - 1
				Yield New Diff(Operation.Equal, _Target(i))
			Next
		End Function
	End Class
End Namespace

Namespace Differencing.Txt
	<System.Runtime.InteropServices.ComVisible(False)> _
	Class Snake
		Dim _Len As Integer
		Property Len() As Integer
			Get
				Return _Len
			End Get
			Set(ByVal value As Integer)
				_Len = value
			End Set
		End Property
		''' <summary>
		''' Inside Snake, Type resolves to the nested enum, not to System.Type.
		''' </summary>
		Dim _Typ As Type
		Property Typ() As Type
			Get
				Return _Typ
			End Get
			Set(ByVal value As Type)
				_Typ = value
			End Set
		End Property
		Dim _X As BegEnd
		Property X() As BegEnd
			Get
				Return _X
			End Get
			Set(ByVal value As BegEnd)
				_X = value
			End Set
		End Property
		Dim _Y As BegEnd
		Property Y() As BegEnd
			Get
				Return _Y
			End Get
			Set(ByVal value As BegEnd)
				_Y = value
			End Set
		End Property
		Public Sub New()
			X = New BegEnd
			Y = New BegEnd
		End Sub
		''' <summary>
		''' The arguments come in the order begX, begY, endX, endY, and each begin/end pair is split
		''' into X and Y.
		''' </summary>
		Public Sub New(ByVal len As Integer, ByVal typ As Type, ByVal begX As Integer, ByVal begY As Integer, ByVal endX As Integer, ByVal endY As Integer)
			X = New BegEnd
			Y = New BegEnd
			_Len = len
			_Typ = typ
			X.Beg = begX
			X.End = endX
			Y.Beg = begY
			Y.End = endY
		End Sub
		<System.Runtime.InteropServices.ComVisible(False)> _
		Friend Enum Type
			None
			fwdX
			fwdY
			revX
			revY
		End Enum
	End Class
End Namespace
