' Stand-in for the enums of the outside assembly Microsoft.Office.Interop.Excel (values as in Excel's
' object model); only the members Dorveren uses, plus the few the stand-in itself needs.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlApplicationInternational
        xlCountryCode = 1
        xlCountrySetting = 2
        xlDecimalSeparator = 3
        xlThousandsSeparator = 4
        xlListSeparator = 5
        xlUpperCaseRowLetter = 6
        xlUpperCaseColumnLetter = 7
        xlLowerCaseRowLetter = 8
        xlLowerCaseColumnLetter = 9
        xlLeftBracket = 10
        xlRightBracket = 11
        xlLeftBrace = 12
        xlRightBrace = 13
        xlColumnSeparator = 14
        xlRowSeparator = 15
    End Enum

    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
        xlNormal = -4143
    End Enum

    Public Enum XlArrangeStyle
        xlArrangeStyleCascade = 7
        xlArrangeStyleTiled = 1
        xlArrangeStyleHorizontal = -4128
        xlArrangeStyleVertical = -4166
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
        xlSheetVeryHidden = 2
    End Enum

    Public Enum XlCalculation
        xlCalculationAutomatic = -4105
        xlCalculationManual = -4135
    End Enum

    Public Enum XlMousePointer
        xlDefault = -4143
        xlWait = 2
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignCenterAcrossSelection = 7
        xlHAlignDistributed = -4117
        xlHAlignFill = 5
        xlHAlignGeneral = 1
        xlHAlignJustify = -4130
        xlHAlignLeft = -4131
        xlHAlignRight = -4152
    End Enum

    Public Enum XlVAlign
        xlVAlignBottom = -4107
        xlVAlignCenter = -4108
        xlVAlignDistributed = -4117
        xlVAlignJustify = -4130
        xlVAlignTop = -4160
    End Enum

    Public Enum XlFindLookIn
        xlValues = -4163
        xlFormulas = -4123
        xlComments = -4144
    End Enum

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
        xlShiftToRight = -4161
    End Enum

    Public Enum XlDeleteShiftDirection
        xlShiftUp = -4162
        xlShiftToLeft = -4159
    End Enum

    Public Enum XlDirection
        xlDown = -4121
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Enum XlPasteType
        xlPasteAll = -4104
        xlPasteValues = -4163
        xlPasteFormats = -4122
        xlPasteComments = -4144
    End Enum

    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum

    Public Enum XlLookAt
        xlWhole = 1
        xlPart = 2
    End Enum

    Public Enum XlSearchOrder
        xlByRows = 1
        xlByColumns = 2
    End Enum

    Public Enum XlSearchDirection
        xlNext = 1
        xlPrevious = 2
    End Enum

    Public Enum XlWBATemplate
        xlWBATWorksheet = -4167
    End Enum

    Public Enum XlFileFormat
        xlOpenXMLTemplate = 54
    End Enum

    Public Enum XlThemeColor
        xlThemeColorDark2 = 3
        xlThemeColorLight2 = 4
    End Enum

    Public Enum XlThemeFont
        xlThemeFontNone = 0
        xlThemeFontMajor = 1
        xlThemeFontMinor = 2
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
        xlDash = -4115
        xlDashDot = 4
        xlDashDotDot = 5
        xlDot = -4118
        xlDouble = -4119
        xlSlantDashDot = 13
        xlLineStyleNone = -4142
    End Enum

    Public Enum XlBorderWeight
        xlHairline = 1
        xlThin = 2
        xlMedium = -4138
        xlThick = 4
    End Enum

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
    End Enum

    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
        xlColorIndexNone = -4142
    End Enum

    Public Enum XlPlacement
        xlMoveAndSize = 1
    End Enum

    Public Enum XlListObjectSourceType
        xlSrcRange = 1
    End Enum

    Public Enum XlYesNoGuess
        xlGuess = 0
        xlYes = 1
        xlNo = 2
    End Enum

    Public Enum XlSummaryRow
        xlSummaryAbove = 0
        xlSummaryBelow = 1
    End Enum

    Public Enum XlSummaryColumn
        xlSummaryOnLeft = -4131
        xlSummaryOnRight = -4152
    End Enum

    Public Enum XlPrintLocation
        xlPrintNoComments = -4142
    End Enum

    Public Enum XlPrintErrors
        xlPrintErrorsDisplayed = 0
    End Enum

    Public Enum Constants
        xlAbove = 0
        xlAutomatic = -4105
        xlNone = -4142
        xlSolid = 1
    End Enum

    Public Enum XlPageOrientation
        xlPortrait = 1
        xlLandscape = 2
    End Enum

    Public Enum XlOrder
        xlDownThenOver = 1
        xlOverThenDown = 2
    End Enum

    Public Enum XlXmlImportResult
        xlXmlImportSuccess = 0
        xlXmlImportElementsTruncated = 1
        xlXmlImportValidationFailed = 2
    End Enum

    Public Enum XlCellType
        xlCellTypeVisible = 12
    End Enum

    Public Enum XlInsertFormatOrigin
        xlFormatFromLeftOrAbove = 0
        xlFormatFromRightOrBelow = 1
    End Enum

    Public Enum XlSortDataOption
        xlSortTextAsNumbers = 1
    End Enum

    Public Enum XlSortOrientation
        xlSortColumns = 1
    End Enum

    Public Enum XlSortMethod
        xlPinYin = 1
    End Enum

    Public Enum XlSortOrder
        xlAscending = 1
        xlDescending = 2
    End Enum

    Public Enum XlDisplayDrawingObjects
        xlDisplayShapes = -4104
        xlHide = 3
    End Enum

    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum

End Namespace
