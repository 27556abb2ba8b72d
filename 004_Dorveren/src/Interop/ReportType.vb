Imports System.ComponentModel

Namespace Interop

    ''' <summary>
    ''' The report types as COM clients pass them. The values are the negated values of
    ''' Dorveren.ReportType: the report code takes Math.Abs of Settings.Report, so either form
    ''' selects the same report.
    ''' </summary>
    <Description("The type of report to create after Execute.")>
    Public Enum ReportType
        None = 0
        Standard = -1
        Hyperlinks = -2
        XmlWorkbook = -3
        XmlOnly = -4
    End Enum

End Namespace
