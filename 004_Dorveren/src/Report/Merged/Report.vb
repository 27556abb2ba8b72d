' Merges each compared pair of a project into its source side in Excel. Missing target columns and
' rows are first copied onto the source, each source range is then frozen to values, and finally
' differing content is merged into the source. The constructor runs these three steps in that
' order. During the steps, calculation is manual, the cursor shows waiting, and interaction and
' alerts are off; a Finally block resets these settings even if a step throws.
Option Strict On

Imports System.Reflection.Missing
Imports System.Runtime.InteropServices
Imports Sync = Dorveren.Report.Merged
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Report.Merged
    <ComVisible(False)>
    Public Class Report
        Friend wkb As Excel.Workbook

        Private ReadOnly prj As Project
        Private wksTmp As Excel.Worksheet
        Private wksIdx As Excel.Worksheet

        Public Sub New(prj As Project)
            Me.prj = prj

            Dim cacheCalculationState As Excel.XlCalculation = xl.Calculation
            Dim cacheCursor As Excel.XlMousePointer = xl.Cursor
            Dim cacheInteractive As Boolean = xl.Interactive
            xl.Calculation = Excel.XlCalculation.xlCalculationManual
            xl.Cursor = Excel.XlMousePointer.xlWait
            ' Interactive is switched only when it was on, so a caller that had already disabled
            ' it keeps it disabled afterwards.
            If cacheInteractive Then xl.Interactive = False
            xl.DisplayAlerts = False

            '----------------------------

            Try
                MergeMiss()
                DoValues()
                MergeDiff()

                '-----------------

            Finally
                xl.DisplayAlerts = True
                If cacheInteractive Then xl.Interactive = True
                xl.Cursor = cacheCursor
                xl.Calculation = cacheCalculationState
            End Try
        End Sub

        Public Sub MergeMiss()
            For Each p In prj.Pairs
                ' Only results recorded on the target side are applied, each updating the source.
                For Each r In p.Results(ResultType.MissingCol).Where(Function(e) e.ID = SideID.tgt)
                    r.DoUpdate(SideID.src)
                Next
                For Each r In p.Results(ResultType.MissingRow).Where(Function(e) e.ID = SideID.tgt)
                    r.DoUpdate(SideID.src)
                Next
            Next
        End Sub

        Public Sub DoValues()
            For Each p In prj.Pairs
                ' Copying a range and pasting values onto itself replaces its formulas with their
                ' current results.
                p(SideID.src).Range.Copy()
                p(SideID.src).Range.PasteSpecial(Excel.XlPasteType.xlPasteValues, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            Next
        End Sub

        Public Sub MergeDiff()
            For Each p In prj.Pairs
                For Each r As ResultDiff In p.Results(ResultType.DifferentContent)
                    r.DoMerge(SideID.src)
                Next
            Next
        End Sub
    End Class
End Namespace
