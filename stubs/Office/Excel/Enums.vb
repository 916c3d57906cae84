' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): its enumerations, with the values
' the object model documents, as far as the spreadsheet part and a learner's work use them.
Namespace Global.Microsoft.Office.Interop.Excel

    Public Enum Constants
        xlNone = -4142
        xlOn = 1
        xlOff = -4146
        xlComments = -4144
        xlGeneral = 1
        xlBottom = -4107
        xlTop = -4160
        xlLeft = -4131
        xlRight = -4152
        xlCenter = -4108
        xlHorizontal = -4128
        xlSolid = 1
        xlAutomatic = -4105
        xlMixed = 2
    End Enum

    Public Enum XlCommentDisplayMode
        xlNoIndicator = 0
        xlCommentIndicatorOnly = -1
        xlCommentAndIndicator = 1
    End Enum

    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
        xlNormal = -4143
    End Enum

    Public Enum XlWindowView
        xlNormalView = 1
        xlPageBreakPreview = 2
        xlPageLayoutView = 3
    End Enum

    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
        xlColorIndexNone = -4142
    End Enum

    Public Enum XlBordersIndex
        xlDiagonalDown = 5
        xlDiagonalUp = 6
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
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

    Public Enum XlUnderlineStyle
        ''' <summary>
        ''' Three of Excel's underline styles are here. The library also has
        ''' xlUnderlineStyleSingleAccounting (4) and xlUnderlineStyleDoubleAccounting (5), so code
        ''' using those does not build against this stub.
        ''' </summary>
        xlUnderlineStyleNone = -4142
        xlUnderlineStyleSingle = 2
        xlUnderlineStyleDouble = -4119
    End Enum

    Public Enum XlHAlign
        ''' <summary>
        ''' Excel's XlHAlign also has xlHAlignDistributed (-4117), which this stub lacks, so code
        ''' naming it does not build here.
        ''' </summary>
        xlHAlignGeneral = 1
        xlHAlignLeft = -4131
        xlHAlignCenter = -4108
        xlHAlignRight = -4152
        xlHAlignFill = 5
        xlHAlignJustify = -4130
        xlHAlignCenterAcrossSelection = 7
    End Enum

    Public Enum XlVAlign
        xlVAlignBottom = -4107
        xlVAlignCenter = -4108
        xlVAlignTop = -4160
    End Enum

    Public Enum XlOrientation
        xlDownward = -4170
        xlHorizontal = -4128
        xlUpward = -4171
        xlVertical = -4166
    End Enum

    Public Enum XlCheckBoxState
        xlOn = 1
        xlOff = -4146
        xlMixed = 2
    End Enum

    ''' <summary>A check box's state as its ControlFormat.Value gives it.</summary>
    Public Enum XlChecked
        xlChecked = 1
        xlUnchecked = -4146
        xlMixed = 2
    End Enum

    Public Enum XlOnOff
        xlOn = 1
        xlOff = -4146
    End Enum

    Public Enum XlFormControl
        xlButtonControl = 0
        xlCheckBox = 1
        xlDropDown = 2
        xlEditBox = 3
        xlGroupBox = 4
        xlLabel = 5
        xlListBox = 6
        xlOptionButton = 7
        xlScrollBar = 8
        xlSpinner = 9
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
        xlSeriesAxis = 3
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum

    Public Enum XlChartType
        ''' <summary>
        ''' Five of Excel's chart types are here. The library has many more, such as xlArea (1) and
        ''' xlXYScatter (-4169), and code naming those does not build against this stub.
        ''' </summary>
        xlLine = 4
        xlPie = 5
        xlColumnClustered = 51
        xlColumnStacked = 52
        xlBarClustered = 57
    End Enum

    Public Enum XlLegendPosition
        xlLegendPositionBottom = -4107
        xlLegendPositionCorner = 2
        xlLegendPositionCustom = -4161
        xlLegendPositionLeft = -4131
        xlLegendPositionRight = -4152
        xlLegendPositionTop = -4160
    End Enum

    Public Enum XlDataLabelPosition
        xlLabelPositionCenter = -4108
        xlLabelPositionOutsideEnd = 2
        xlLabelPositionInsideEnd = 3
        xlLabelPositionInsideBase = 4
    End Enum

    Public Enum XlTickLabelPosition
        xlTickLabelPositionNextToAxis = 4
        xlTickLabelPositionHigh = -4127
        xlTickLabelPositionLow = -4134
        xlTickLabelPositionNone = -4142
    End Enum

    Public Enum XlPageOrientation
        xlPortrait = 1
        xlLandscape = 2
    End Enum

    Public Enum XlPageBreak
        xlPageBreakAutomatic = -4105
        xlPageBreakManual = -4135
        xlPageBreakNone = -4142
    End Enum

    Public Enum XlDVType
        xlValidateInputOnly = 0
        xlValidateWholeNumber = 1
        xlValidateDecimal = 2
        xlValidateList = 3
        xlValidateDate = 4
        xlValidateTime = 5
        xlValidateTextLength = 6
        xlValidateCustom = 7
    End Enum

    Public Enum XlFormatConditionType
        xlCellValue = 1
        xlExpression = 2
    End Enum

    Public Enum XlFormatConditionOperator
        xlBetween = 1
        xlNotBetween = 2
        xlEqual = 3
        xlNotEqual = 4
        xlGreater = 5
        xlLess = 6
        xlGreaterEqual = 7
        xlLessEqual = 8
    End Enum

    Public Enum XlConsolidationFunction
        xlAverage = -4106
        xlCount = -4112
        xlMax = -4136
        xlMin = -4139
        xlSum = -4157
    End Enum

    Public Enum XlLayoutRowType
        xlCompactRow = 0
        xlTabularRow = 1
        xlOutlineRow = 2
    End Enum

    Public Enum XlSearchOrder
        xlByRows = 1
        xlByColumns = 2
    End Enum

    Public Enum XlSearchDirection
        xlNext = 1
        xlPrevious = 2
    End Enum

    Public Enum XlLookAt
        xlWhole = 1
        xlPart = 2
    End Enum

    Public Enum XlFindLookIn
        xlFormulas = -4123
        xlValues = -4163
        xlComments = -4144
    End Enum

    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
        xlSheetVeryHidden = 2
    End Enum

    Public Enum XlSummaryRow
        xlSummaryAbove = 0
        xlSummaryBelow = 1
    End Enum

    Public Enum XlTextParsingType
        xlDelimited = 1
        xlFixedWidth = 2
    End Enum

    Public Enum XlTextQualifier
        xlTextQualifierDoubleQuote = 1
        xlTextQualifierNone = -4142
        xlTextQualifierSingleQuote = 2
    End Enum

    Public Enum XlCellInsertionMode
        xlOverwriteCells = 0
        xlInsertDeleteCells = 1
        xlInsertEntireRows = 2
    End Enum

    Public Enum XlHighlightChangesTime
        xlSinceMyLastSave = 1
        xlAllChanges = 2
        xlNotYetReviewed = 3
    End Enum

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
        xlShared = 2
        xlExclusive = 3
    End Enum

    Public Enum XlSheetType
        xlChart = -4109
        xlWorksheet = -4167
    End Enum

    Public Enum XlDeleteShiftDirection
        xlShiftToLeft = -4159
        xlShiftUp = -4162
    End Enum

    Public Enum XlAutoFilterOperator
        xlAnd = 1
        xlOr = 2
        xlTop10Items = 3
        xlBottom10Items = 4
        xlTop10Percent = 5
        xlBottom10Percent = 6
        xlFilterValues = 7
    End Enum

    Public Enum XlPivotFieldOrientation
        xlHidden = 0
        xlRowField = 1
        xlColumnField = 2
        xlPageField = 3
        xlDataField = 4
    End Enum

    Public Enum XlSortOrder
        xlAscending = 1
        xlDescending = 2
    End Enum

    Public Enum XlThemeColor
        xlThemeColorDark1 = 1
        xlThemeColorLight1 = 2
        xlThemeColorDark2 = 3
        xlThemeColorLight2 = 4
        xlThemeColorAccent1 = 5
        xlThemeColorAccent2 = 6
        xlThemeColorAccent3 = 7
        xlThemeColorAccent4 = 8
        xlThemeColorAccent5 = 9
        xlThemeColorAccent6 = 10
    End Enum

    Public Enum XlFileFormat
        xlWorkbookNormal = -4143
        xlTemplate = 17
        xlHtml = 44
        xlWebArchive = 45
        xlWorkbookDefault = 51
        xlOpenXMLWorkbookMacroEnabled = 52
        xlOpenXMLTemplate = 54
    End Enum

    Public Enum XlSourceType
        xlSourceWorkbook = 0
        xlSourceSheet = 1
        xlSourcePrintArea = 2
        xlSourceAutoFilter = 3
        xlSourceRange = 4
        xlSourceChart = 5
        xlSourcePivotTable = 6
        xlSourceQuery = 7
    End Enum

    Public Enum XlHtmlType
        xlHtmlStatic = 0
        xlHtmlCalc = 1
        xlHtmlList = 2
        xlHtmlChart = 3
    End Enum

End Namespace
