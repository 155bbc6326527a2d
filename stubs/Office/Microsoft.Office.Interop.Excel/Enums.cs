// Stands in for Office (Excel): the enumerations that the model and the parts' copies name.
namespace Microsoft.Office.Interop.Excel
{
    public enum XlRunAutoMacro
    {
        xlAutoOpen = 1,
        xlAutoClose = 2,
        xlAutoActivate = 3,
        xlAutoDeactivate = 4
    }

    public enum XlColorIndex
    {
        xlColorIndexAutomatic = -4105,
        xlColorIndexNone = -4142
    }

    public enum XlLookAt
    {
        xlWhole = 1,
        xlPart = 2
    }

    public enum XlSearchDirection
    {
        xlNext = 1,
        xlPrevious = 2
    }

    public enum XlReferenceStyle
    {
        xlA1 = 1,
        xlR1C1 = -4150
    }

    /// <summary>
    /// Named by the parts' copy of Borders; its members come as callers need them.
    /// </summary>
    public enum XlBordersIndex
    {
        xlDiagonalDown = 5,
        xlDiagonalUp = 6,
        xlEdgeLeft = 7,
        xlEdgeTop = 8,
        xlEdgeBottom = 9,
        xlEdgeRight = 10,
        xlInsideVertical = 11,
        xlInsideHorizontal = 12
    }

    public enum XlCutCopyMode
    {
        xlCopy = 1,
        xlCut = 2
    }

    public enum XlWindowState
    {
        xlMaximized = -4137,
        xlMinimized = -4140,
        xlNormal = -4143
    }

    public enum XlCalculation
    {
        xlCalculationAutomatic = -4105,
        xlCalculationManual = -4135,
        xlCalculationSemiautomatic = 2
    }

    public enum XlCalculationInterruptKey
    {
        xlNoKey = 0,
        xlEscKey = 1,
        xlAnyKey = 2
    }

    /// <summary>
    /// Excel also has xlCellTypeAllFormatConditions (-4172), xlCellTypeSameFormatConditions (-4173)
    /// and xlCellTypeSameValidation (-4175); this stub names none of them, so those numbers cast to
    /// an unnamed value.
    /// </summary>
    public enum XlCellType
    {
        xlCellTypeConstants = 2,
        xlCellTypeBlanks = 4,
        xlCellTypeLastCell = 11,
        xlCellTypeVisible = 12,
        xlCellTypeFormulas = -4123,
        xlCellTypeComments = -4144,
        xlCellTypeAllValidation = -4174
    }

    /// <summary>What SpecialCells(xlCellTypeConstants or xlCellTypeFormulas) keeps: numbers, text, logical values, errors.</summary>
    [System.Flags]
    public enum XlSpecialCellsValue
    {
        xlNumbers = 1,
        xlTextValues = 2,
        xlLogical = 4,
        xlErrors = 16
    }

    /// <summary>
    /// Excel also has xlPasteValidation (6), xlPasteAllExceptBorders (7),
    /// xlPasteFormulasAndNumberFormats (11) and xlPasteValuesAndNumberFormats (12), which this stub
    /// leaves out.
    /// </summary>
    public enum XlPasteType
    {
        xlPasteAll = -4104,
        xlPasteFormulas = -4123,
        xlPasteValues = -4163,
        xlPasteFormats = -4122,
        xlPasteComments = -4144,
        xlPasteColumnWidths = 8
    }

    public enum XlPasteSpecialOperation
    {
        xlPasteSpecialOperationNone = -4142,
        xlPasteSpecialOperationAdd = 2,
        xlPasteSpecialOperationSubtract = 3,
        xlPasteSpecialOperationMultiply = 4,
        xlPasteSpecialOperationDivide = 5
    }

    public enum XlFileAccess
    {
        xlReadWrite = 2,
        xlReadOnly = 3
    }

    public enum XlEnableCancelKey
    {
        xlDisabled = 0,
        xlInterrupt = 1,
        xlErrorHandler = 2
    }

    public enum XlCorruptLoad
    {
        xlNormalLoad = 0,
        xlRepairFile = 1,
        xlExtractData = 2
    }

    public enum XlApplicationInternational
    {
        xlDecimalSeparator = 3,
        xlThousandsSeparator = 4,
        xlListSeparator = 5,
        xlCurrencyCode = 25,
        xlGeneralFormatName = 26,
        xlDateOrder = 32
    }

    public enum XlBuiltInDialog
    {
        xlDialogWorkbookMove = 282,
        xlDialogSaveAs = 5,
        xlDialogRun = 17
    }

    /// <summary>
    /// Only some of Excel's file formats are named; others, such as xlOpenDocumentSpreadsheet (60)
    /// or xlCSVUTF8 (62), have no member here.
    /// </summary>
    public enum XlFileFormat
    {
        xlExcel4 = 33,
        xlExcel12 = 50,
        xlOpenXMLWorkbook = 51,
        xlOpenXMLWorkbookMacroEnabled = 52,
        xlExcel8 = 56,
        xlCSV = 6,
        xlWorkbookNormal = -4143
    }

    public enum XlSaveConflictResolution
    {
        xlUserResolution = 1,
        xlLocalSessionChanges = 2,
        xlOtherSessionChanges = 3
    }

    public enum XlFindLookIn
    {
        xlFormulas = -4123,
        xlComments = -4144,
        xlValues = -4163
    }

    public enum XlSearchOrder
    {
        xlByRows = 1,
        xlByColumns = 2
    }

    /// <summary>
    /// Excel's other sheet types, xlDialogSheet (-4116), xlExcel4MacroSheet (3) and
    /// xlExcel4IntlMacroSheet (4), are missing from this stub.
    /// </summary>
    public enum XlSheetType
    {
        xlChart = -4109,
        xlWorksheet = -4167
    }

    public enum XlSortOrder
    {
        xlAscending = 1,
        xlDescending = 2
    }

    public enum XlSortDataOption
    {
        xlSortNormal = 0,
        xlSortTextAsNumbers = 1
    }

    /// <summary>What RemoveDocumentInformation removes; callers name the members in their messages.</summary>
    public enum XlRemoveDocInfoType
    {
        xlRDIComments = 1,
        xlRDIRemovePersonalInformation = 4,
        xlRDIDocumentProperties = 8,
        xlRDIAll = 99
    }

    public enum XlOLEType
    {
        xlOLELink = 0,
        xlOLEEmbed = 1,
        xlOLEControl = 2
    }

    // Charts: the stand-in makes none, but the parts' chart models carry these.
    public enum XlAxisType { xlCategory = 1, xlValue = 2, xlSeriesAxis = 3 }
    public enum XlAxisGroup { xlPrimary = 1, xlSecondary = 2 }
    public enum XlCategoryType { xlAutomaticScale = -4105 }
    public enum XlDisplayUnit { xlHundreds = -2 }
    public enum XlTickLabelPosition { xlTickLabelPositionNextToAxis = 4 }
    public enum XlTickMark { xlTickMarkNone = -4142, xlTickMarkOutside = 3 }
    public enum XlAxisCrosses { xlAxisCrossesAutomatic = -4105 }
    public enum XlTimeUnit { xlDays = 0 }
    public enum XlScaleType { xlScaleLinear = -4132 }
    public enum XlDataLabelPosition { xlLabelPositionBestFit = 5 }
    public enum XlChartSplitType { xlSplitByPosition = 1 }
    public enum XlSizeRepresents { xlSizeIsArea = 1 }
    public enum XlRowCol { xlColumns = 2 }
    public enum XlDisplayBlanksAs { xlInterpolated = 3 }
    public enum XlLegendPosition { xlLegendPositionRight = -4152, xlLegendPositionBottom = -4107, xlLegendPositionLeft = -4131 }
    public enum XlMarkerStyle { xlMarkerStyleNone = -4142 }
    public enum XlChartElementPosition { xlChartElementPositionAutomatic = -4105 }

    /// <summary>
    /// Only some of Excel's chart types are listed; the 3-D, radar, surface, bubble, cone, cylinder
    /// and pyramid kinds have no member here.
    /// </summary>
    public enum XlChartType
    {
        xlColumnClustered = 51, xlColumnStacked = 52, xlColumnStacked100 = 53,
        xlBarClustered = 57, xlBarStacked = 58, xlBarStacked100 = 59,
        xlLine = 4, xlLineStacked = 63, xlLineStacked100 = 64,
        xlLineMarkers = 65, xlLineMarkersStacked = 66, xlLineMarkersStacked100 = 67,
        xlPie = 5, xlPieExploded = 69, xlPieOfPie = 68,
        xlDoughnut = -4120, xlDoughnutExploded = 80,
        xlArea = 1, xlAreaStacked = 76, xlAreaStacked100 = 77,
        xlXYScatter = -4169, xlXYScatterSmooth = 72, xlXYScatterSmoothNoMarkers = 73,
        xlXYScatterLines = 74, xlXYScatterLinesNoMarkers = 75,
        xlStockHLC = 88, xlStockOHLC = 89, xlStockVHLC = 90, xlStockVOHLC = 91
    }

    public enum XlAutoFilterOperator { xlAnd = 1, xlOr = 2, xlFilterValues = 7 }
    public enum XlConstants { xlNone = -4142 }
    public enum XlCopyPictureFormat { xlPicture = -4147, xlBitmap = 2 }
    public enum XlPictureAppearance { xlScreen = 1, xlPrinter = 2 }
    public enum XlInsertShiftDirection { xlShiftDown = -4121, xlShiftToRight = -4161 }
    public enum XlDeleteShiftDirection { xlShiftUp = -4162, xlShiftToLeft = -4159 }
    public enum XlInsertFormatOrigin { xlFormatFromLeftOrAbove = 0, xlFormatFromRightOrBelow = 1 }
    public enum XlYesNoGuess { xlGuess = 0, xlYes = 1, xlNo = 2 }
    public enum XlListObjectSourceType { xlSrcExternal = 0, xlSrcRange = 1, xlSrcXml = 2, xlSrcQuery = 3, xlSrcModel = 4 }
    public enum XlSortMethod { xlPinYin = 1, xlStroke = 2 }
    public enum XlSortOrientation { xlSortColumns = 1, xlSortRows = 2 }
    public enum XlSaveAsAccessMode { xlNoChange = 1, xlShared = 2, xlExclusive = 3 }
    public enum XlSheetVisibility { xlSheetVisible = -1, xlSheetHidden = 0, xlSheetVeryHidden = 2 }
    public enum XlLink { xlExcelLinks = 1, xlOLELinks = 2 }
    public enum XlLinkInfo { xlLinkInfoStatus = 3 }
    public enum XlLinkStatus { xlLinkStatusOK = 0, xlLinkStatusMissingFile = 1 }
    public enum XlLinkType { xlLinkTypeExcelLinks = 1, xlLinkTypeOLELinks = 2 }
    public enum XlUnderlineStyle { xlUnderlineStyleNone = -4142, xlUnderlineStyleSingle = 2, xlUnderlineStyleDouble = -4119 }
    public enum XlPattern { xlPatternNone = -4142, xlPatternSolid = 1, xlPatternLinearGradient = 4000, xlPatternRectangularGradient = 4001 }
    /// <summary>
    /// Excel also has xlDashDot (4), xlDashDotDot (5) and xlSlantDashDot (13), which this stub
    /// leaves out.
    /// </summary>
    public enum XlLineStyle { xlLineStyleNone = -4142, xlContinuous = 1, xlDash = -4115, xlDot = -4118, xlDouble = -4119 }
    public enum XlBorderWeight { xlHairline = 1, xlThin = 2, xlMedium = -4138, xlThick = 4 }
    /// <summary>
    /// Stops at the second accent; Excel goes on to xlThemeColorAccent3 through xlThemeColorAccent6
    /// (7 to 10), xlThemeColorHyperlink (11) and xlThemeColorFollowedHyperlink (12).
    /// </summary>
    public enum XlThemeColor { xlThemeColorDark1 = 1, xlThemeColorLight1 = 2, xlThemeColorDark2 = 3, xlThemeColorLight2 = 4, xlThemeColorAccent1 = 5, xlThemeColorAccent2 = 6 }
    public enum XlThemeFont { xlThemeFontNone = 0, xlThemeFontMajor = 1, xlThemeFontMinor = 2 }
    public enum XlHAlign { xlHAlignGeneral = 1, xlHAlignLeft = -4131, xlHAlignCenter = -4108, xlHAlignRight = -4152, xlHAlignJustify = -4130 }
    public enum XlVAlign { xlVAlignTop = -4160, xlVAlignCenter = -4108, xlVAlignBottom = -4107, xlVAlignJustify = -4130 }
    public enum XlOrientation { xlHorizontal = -4128, xlVertical = -4166, xlUpward = -4171, xlDownward = -4170 }
    public enum XlReadingOrder { xlContext = -5002, xlLTR = -5003, xlRTL = -5004 }
    public enum XlDVType { xlValidateInputOnly = 0, xlValidateWholeNumber = 1, xlValidateDecimal = 2, xlValidateList = 3, xlValidateDate = 4, xlValidateTime = 5, xlValidateTextLength = 6, xlValidateCustom = 7 }
    public enum XlDVAlertStyle { xlValidAlertStop = 1, xlValidAlertWarning = 2, xlValidAlertInformation = 3 }
    public enum XlFormatConditionOperator { xlBetween = 1, xlNotBetween = 2, xlEqual = 3, xlNotEqual = 4, xlGreater = 5, xlLess = 6, xlGreaterEqual = 7, xlLessEqual = 8 }
    public enum XlConsolidationFunction { xlSum = -4157, xlCount = -4112, xlAverage = -4106 }
    public enum XlConnectionType { xlConnectionTypeOLEDB = 1, xlConnectionTypeODBC = 2 }
    public enum Constants { xlNone = -4142, xlAutomatic = -4105 }
}
