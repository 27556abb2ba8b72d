' Pairs a pair's source and target columns by header name and records the outcome in a MapList and
' the pair's results. Link matches names with RelaxedKeyCompare and adds each match as a Link of
' column indexes. Links whose source column is in DBPrim also go to colPrimary. A field with no
' match gets a line, a ColMapItem and a MissingCol result, whose text GetFld reads from the lists
' stored in pair.Results.DBFlds.
Imports Dorveren.Base
Imports Dorveren.Linkers

Namespace Linkers.DB
    Friend Class ColLinker
        Private ReadOnly pair As Pair

        Public Sub New(pair As Pair)
            Me.pair = pair
        End Sub

        Friend Sub Link(ml As MapList)
            Dim tm As MapList = ml
            Dim srcFlds, tgtFlds As List(Of DBItem)
            Dim haveID As Boolean

            ' A "VelrerenID" column on either side is deleted from the sheet. The loop then runs once
            ' more so the field lists and stored results are re-read without it, and that second
            ' pass leaves at the haveID check.
            Do
                srcFlds = pair(SideID.src).DBFields
                tgtFlds = pair(SideID.tgt).DBFields

                pair.Results.DBFlds(SideID.src) = srcFlds
                pair.Results.DBFlds(SideID.tgt) = tgtFlds

                If haveID Then Exit Do

                For id As Integer = 0 To 1
                    ' The name must equal VelrerenID exactly, case and spaces included, and its
                    ' Idx gives the column of the side's range to delete.
                    Dim col = pair.Results.DBFlds(CType(id, SideID)).Where(Function(e) e.Key = "VelrerenID")
                    If col.Count Then
                        haveID = True
                        pair(CType(id, SideID)).Range.GetCols(col.First.Idx, 1).Delete()
                        pair(CType(id, SideID)).RangeReset()
                    End If
                Next
            Loop While haveID

            Dim comp = New DBItem.RelaxedKeyCompare()
            ' Intersect returns the distinct items of its first list that have a relaxed match in
            ' the second, so srcDupls holds source items and tgtDupls target items. The Except
            ' calls below compare by reference, since DBItem does not override Equals, and they
            ' work because of this.
            Dim srcDupls = srcFlds.Intersect(tgtFlds, comp).ToArray()
            Dim tgtDupls = tgtFlds.Intersect(srcFlds, comp).ToArray()

            ' Each source field is paired with every target field of equal relaxed key. For
            ' example, source Name at 3 and target "name " at 5 give Link(3, 5).
            Dim lnks = srcFlds.Join(tgtFlds,
                                    Function(s) s,
                                    Function(t) t,
                                    Function(s, t) New Link(s.Idx, t.Idx),
                                    comp).ToArray

            '
            '  Add primary key columns...
            '
            tm.colPrimary.AddRange(pair.DBPrim.Join(lnks, Function(p) p.Idx, Function(cols) cols.src, Function(p, cols) cols))

            '
            '  Add field/column mapping...
            '
            Dim flds = lnks.ToBaseList
            flds.Chunk(1024)

            tm.cols.AddRange(flds)

            '
            '  Add missing fields on both sides...
            '
            Dim srcMisses = srcFlds.Except(srcDupls).Select(Function(e) New Line(e.Idx, Integer.MaxValue, 1, 0)).ToArray
            ' As with the source fields above, an unmatched target field's line gives
            ' Integer.MaxValue as its position on the side that lacks it.
            Dim tgtMisses = tgtFlds.Except(tgtDupls).Select(Function(e) New Line(Integer.MaxValue, e.Idx, 0, 1)).ToArray

#Region "Work on Misses"
            tm.cols.AddRange(srcMisses)
            tm.cols.AddRange(tgtMisses)

            Dim srcAix = srcMisses.Select(Function(e) New ColMapItem(tm, e, SideID.src))
            Dim tgtAix = tgtMisses.Select(Function(e) New ColMapItem(tm, e, SideID.tgt))

            tm.AddRange(srcAix)
            tm.AddRange(tgtAix)

            Dim srcMissingColsRes = srcAix.
Select(Function(e)
           Return New ResultMiss(e, ResultType.MissingCol, GetFld(SideID.src, e))
       End Function)
            Dim tgtMissingColsRes = tgtAix.
Select(Function(e)
           Return New ResultMiss(e, ResultType.MissingCol, GetFld(SideID.tgt, e))
       End Function)

            pair.Results.Items.AddRange(srcMissingColsRes)
            pair.Results.Items.AddRange(tgtMissingColsRes)
#End Region
        End Sub

        ''' <summary>
        ''' Finds the stored field whose Idx equals the map item's column position on side id, and
        ''' returns its name with tabs shown as |.
        ''' </summary>
        Private Function GetFld(id As SideID, e As MapItem) As String
            Return pair.Results.DBFlds(id).Find(Function(f) f.Idx = e.col.pos(id)).Key.Replace(vbTab, "|")
        End Function
    End Class
End Namespace
