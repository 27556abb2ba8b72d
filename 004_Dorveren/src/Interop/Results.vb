Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Interop

    <Guid("C0010011-C800-11e2-a2b2-c485081a6f2a")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(_IVelrerenResults))>
    <Description("The Results contains the differences found.
    Child of Project and each Pair.")>
    Public Class Results : Inherits StandardOleMarshalObject : Implements _IVelrerenResults

        ''' <summary>The pairs summed: the one pair, or all pairs of the project.</summary>
        Private ReadOnly pairs As List(Of Dorveren.Pair)
        Private ReadOnly project As Dorveren.Project

        Public Sub New(pair As Dorveren.Pair)
            pairs = New List(Of Dorveren.Pair) From {pair}
        End Sub

        Public Sub New(project As Dorveren.Project)
            Me.project = project
            pairs = project.Pairs.ToList
        End Sub

        Private Shared ReadOnly Types As ResultType() = {
            ResultType.MissingWks, ResultType.MissingCol, ResultType.MissingRow, ResultType.DuplicateRec, ResultType.DuplicateKey,
            ResultType.DifferentContent, ResultType.DifferentValue, ResultType.DifferentFormat, ResultType.DifferentComment, ResultType.DifferentName}

        ''' <summary>The counts of all pairs summed.</summary>
        Private Function Counts() As ResultCounts
            Dim c As New ResultCounts(Nothing)
            c.Clear(True)
            For Each p In pairs
                c.Add(p.Results.Counts)
            Next
            Return c
        End Function

        Private Function Count(t As ResultType, id As SideID) As Integer
            If t = ResultType.MissingWks Then Return MissingSheets(id)
            Dim c = Counts()
            Return If(id = SideID.src OrElse id = SideID.tgt OrElse id = SideID.lnk, c.GetCnt(t, id), c.GetCnt(t))
        End Function

        Public Function MissingSheets(id As SideID) As Integer Implements _IVelrerenResults.MissingSheets
            If project Is Nothing OrElse project.Pairs.IsManual Then Return 0
            Select Case id
                Case SideID.src : Return project.Pairs.SourceUnmatched.Count
                Case SideID.tgt : Return project.Pairs.TargetUnmatched.Count
                Case Else : Return project.Pairs.SourceUnmatched.Count + project.Pairs.TargetUnmatched.Count
            End Select
        End Function

        Public Function MissingCols(id As SideID) As Integer Implements _IVelrerenResults.MissingCols
            Return Count(ResultType.MissingCol, id)
        End Function

        Public Function MissingRows(id As SideID) As Integer Implements _IVelrerenResults.MissingRows
            Return Count(ResultType.MissingRow, id)
        End Function

        Public Function DuplicateRecords(id As SideID) As Integer Implements _IVelrerenResults.DuplicateRecords
            Return Count(ResultType.DuplicateRec, id)
        End Function

        Public Function DuplicateKeys(id As SideID) As Integer Implements _IVelrerenResults.DuplicateKeys
            Return Count(ResultType.DuplicateKey, id)
        End Function

        Public Function DifferentContents() As Integer Implements _IVelrerenResults.DifferentContents
            Return Count(ResultType.DifferentContent, SideID.none)
        End Function

        Public Function DifferentValues() As Integer Implements _IVelrerenResults.DifferentValues
            Return Count(ResultType.DifferentValue, SideID.none)
        End Function

        Public Function DifferentFormats() As Integer Implements _IVelrerenResults.DifferentFormats
            Return Count(ResultType.DifferentFormat, SideID.none)
        End Function

        Public Function DifferentComments() As Integer Implements _IVelrerenResults.DifferentComments
            Return Count(ResultType.DifferentComment, SideID.none)
        End Function

        Public Function DifferentNames() As Integer Implements _IVelrerenResults.DifferentNames
            Return Count(ResultType.DifferentName, SideID.none)
        End Function

        Public Function Sum() As Integer Implements _IVelrerenResults.Sum
            Return Counts().GetSum() + MissingSheets(SideID.none)
        End Function

        Public Function SumByType(Type As ResultType, Optional id As SideID = -1) As Object Implements _IVelrerenResults.SumByType
            Return Count(Type, id)
        End Function

        Public Function SumText() As String Implements _IVelrerenResults.SumText
            Return String.Join(vbLf, Types.Where(Function(t) Count(t, SideID.none) > 0).Select(Function(t) SumTextByType(t)))
        End Function

        ''' <summary>"Caption: n" with the source and target counts for missing and duplicate kinds.</summary>
        Public Function SumTextByType(Type As ResultType) As String Implements _IVelrerenResults.SumTextByType
            Dim caption = Converters.ResourceEnumConverterBase.ConvertToString(Type, True)
            If (Type And ResultType.IsContents) <> 0 Then Return $"{caption}: {Count(Type, SideID.none)}"
            Return $"{caption}: {Count(Type, SideID.src)}|{Count(Type, SideID.tgt)}"
        End Function

        ''' <summary>One row per result type: type, source count, target count, total.</summary>
        Public Function ArrayCounts() As Object Implements _IVelrerenResults.ArrayCounts
            Dim arr(Types.Length - 1, 3) As Object
            For i As Integer = 0 To Types.Length - 1
                arr(i, 0) = Types(i).ToString
                arr(i, 1) = Count(Types(i), SideID.src)
                arr(i, 2) = Count(Types(i), SideID.tgt)
                arr(i, 3) = Count(Types(i), SideID.none)
            Next
            Return arr
        End Function

        ''' <summary>One row per result: pair, type, source and target address and value.</summary>
        Public Function ArrayDetails(Optional Type As ResultType = 0) As Object Implements _IVelrerenResults.ArrayDetails
            Dim rows = (From p In pairs From r In p.Results(Type) Select p, r).ToList
            Dim arr(Math.Max(0, rows.Count - 1), 5) As Object
            For i As Integer = 0 To rows.Count - 1
                With rows(i)
                    arr(i, 0) = .p.IDX
                    arr(i, 1) = .r.Type.ToString
                    arr(i, 2) = .r.Source.Adr
                    arr(i, 3) = .r.Target.Adr
                    arr(i, 4) = .r.Source.Val
                    arr(i, 5) = .r.Target.Val
                End With
            Next
            Return arr
        End Function

        Public Function StringCounts(Optional TabDelimited As Boolean = False, Optional Indent As Short = 0) As String Implements _IVelrerenResults.StringCounts
            Dim sb As New StringBuilder
            Dim pad As New String(" "c, Math.Max(0, CInt(Indent)))
            For Each t In Types
                Dim caption = Converters.ResourceEnumConverterBase.ConvertToString(t, True)
                If TabDelimited Then
                    sb.Append(pad).Append(caption).Append(vbTab).Append(Count(t, SideID.src)).Append(vbTab).Append(Count(t, SideID.tgt)).Append(vbTab).Append(Count(t, SideID.none)).AppendLine()
                Else
                    sb.Append(pad).AppendFormat("{0,-24}{1,8}{2,8}{3,8}", caption, Count(t, SideID.src), Count(t, SideID.tgt), Count(t, SideID.none)).AppendLine()
                End If
            Next
            Return sb.ToString
        End Function

    End Class

End Namespace
