// Stands in for Office (PowerPoint): the enumerations that the model names.
namespace Microsoft.Office.Interop.PowerPoint
{
    public enum PpSlideLayout
    {
        ppLayoutTitle = 1,
        ppLayoutText = 2,
        ppLayoutTitleOnly = 11,
        ppLayoutBlank = 12,
        ppLayoutMixed = -2,
        /// <summary>
        /// From this member down, the numbers differ from PowerPoint's, where ppLayoutTwoColumnText
        /// is 3 and ppLayoutPictureWithCaption 36.
        /// </summary>
        ppLayoutTwoColumnText = 13,
        ppLayoutTable = 14,
        ppLayoutTextAndChart = 15,
        ppLayoutChartAndText = 16,
        ppLayoutOrgchart = 17,
        ppLayoutChart = 18,
        ppLayoutTextAndClipart = 19,
        ppLayoutClipartAndText = 20,
        ppLayoutTextAndObject = 21,
        ppLayoutObjectAndText = 22,
        ppLayoutLargeObject = 23,
        ppLayoutObject = 24,
        ppLayoutTextAndMediaClip = 25,
        ppLayoutMediaClipAndText = 26,
        ppLayoutObjectOverText = 27,
        ppLayoutTextOverObject = 28,
        ppLayoutTextAndTwoObjects = 29,
        ppLayoutTwoObjectsAndText = 30,
        ppLayoutTwoObjectsOverText = 31,
        ppLayoutFourObjects = 32,
        ppLayoutVerticalText = 33,
        ppLayoutClipArtAndVerticalText = 34,
        ppLayoutVerticalTitleAndText = 35,
        ppLayoutVerticalTitleAndTextOverChart = 36,
        ppLayoutTwoObjects = 37,
        ppLayoutObjectAndTwoObjects = 38,
        ppLayoutTwoObjectsAndObject = 39,
        ppLayoutCustom = 40,
        ppLayoutSectionHeader = 41,
        ppLayoutComparison = 42,
        ppLayoutContentWithCaption = 43,
        ppLayoutPictureWithCaption = 44
    }

    public enum PpViewType
    {
        ppViewSlide = 1,
        ppViewSlideMaster = 2,
        ppViewNotesPage = 3,
        ppViewHandoutMaster = 4,
        ppViewNotesMaster = 5,
        ppViewOutline = 6,
        ppViewSlideSorter = 7,
        ppViewTitleMaster = 8,
        ppViewNormal = 9,
        ppViewThumbnails = 12,
        ppViewPrintPreview = 13,
        ppViewMasterThumbnails = 14
    }

    public enum PpAlertLevel
    {
        ppAlertsNone = 1,
        ppAlertsAll = 2
    }

    public enum PpAutoSize
    {
        ppAutoSizeMixed = -2,
        ppAutoSizeNone = 0,
        ppAutoSizeShapeToFitText = 1
    }

    public enum PpBulletType
    {
        ppBulletMixed = -2,
        ppBulletNone = 0,
        ppBulletUnnumbered = 1,
        ppBulletNumbered = 2,
        ppBulletPicture = 3
    }

    public enum PpNumberedBulletStyle
    {
        ppBulletAlphaLCPeriod = 0,
        ppBulletAlphaUCPeriod = 1,
        ppBulletArabicParenRight = 2,
        ppBulletArabicPeriod = 3,
        ppBulletStyleMixed = -2,
        ppBulletRomanLCParenBoth = 4,
        ppBulletRomanLCParenRight = 5,
        ppBulletRomanLCPeriod = 6,
        ppBulletRomanUCPeriod = 7,
        ppBulletAlphaLCParenBoth = 8,
        ppBulletAlphaLCParenRight = 9,
        ppBulletAlphaUCParenBoth = 10,
        ppBulletAlphaUCParenRight = 11,
        ppBulletArabicParenBoth = 12,
        ppBulletArabicPlain = 13,
        ppBulletRomanUCParenBoth = 14,
        ppBulletRomanUCParenRight = 15,
        ppBulletSimpChinPlain = 16,
        ppBulletSimpChinPeriod = 17,
        ppBulletCircleNumDBPlain = 18,
        ppBulletCircleNumWDWhitePlain = 19,
        ppBulletCircleNumWDBlackPlain = 20,
        ppBulletTradChinPlain = 21,
        ppBulletTradChinPeriod = 22,
        ppBulletArabicAlphaDash = 23,
        ppBulletArabicAbjadDash = 24,
        ppBulletHebrewAlphaDash = 25,
        ppBulletKanjiKoreanPlain = 26,
        ppBulletKanjiKoreanPeriod = 27,
        ppBulletArabicDBPlain = 28,
        ppBulletArabicDBPeriod = 29,
        ppBulletThaiAlphaPeriod = 30,
        ppBulletThaiAlphaParenRight = 31,
        ppBulletThaiAlphaParenBoth = 32,
        ppBulletThaiNumPeriod = 33,
        ppBulletThaiNumParenRight = 34,
        ppBulletThaiNumParenBoth = 35,
        ppBulletHindiAlphaPeriod = 36,
        ppBulletHindiNumPeriod = 37,
        ppBulletKanjiSimpChinDBPeriod = 38,
        ppBulletHindiNumParenRight = 39,
        ppBulletHindiAlpha1Period = 40
    }

    public enum PpParagraphAlignment
    {
        ppAlignmentMixed = -2,
        ppAlignLeft = 1,
        ppAlignCenter = 2,
        ppAlignRight = 3,
        ppAlignJustify = 4,
        ppAlignDistribute = 5,
        ppAlignThaiDistribute = 6,
        ppAlignJustifyLow = 7
    }

    public enum PpSaveAsFileType
    {
        ppSaveAsPresentation = 1,
        ppSaveAsPNG = 18,
        ppSaveAsOpenXMLPresentation = 24
    }

    public enum PpChangeCase
    {
        ppCaseSentence = 1,
        ppCaseLower = 2,
        ppCaseUpper = 3,
        ppCaseTitle = 4,
        ppCaseToggle = 5
    }

    public enum PpBorderType
    {
        ppBorderTop = 1,
        ppBorderLeft = 2,
        ppBorderBottom = 3,
        ppBorderRight = 4,
        ppBorderDiagonalDown = 5,
        ppBorderDiagonalUp = 6
    }

    public enum PpSelectionType
    {
        ppSelectionNone = 0,
        ppSelectionSlides = 1,
        ppSelectionShapes = 2,
        ppSelectionText = 3
    }

    public enum XlAxisType
    {
        /// <summary>
        /// These are 0, 1 and 2 here; in Office they are 1, 2 and 3.
        /// </summary>
        xlCategory,
        xlValue,
        xlSeriesAxis
    }

    public enum XlAxisGroup
    {
        /// <summary>
        /// These are 0 and 1 here; in Office they are 1 and 2.
        /// </summary>
        xlPrimary,
        xlSecondary
    }

    public enum XlCategoryType
    {
        /// <summary>
        /// In Office xlAutomaticScale is -4105, xlCategoryScale 2 and xlTimeScale 3.
        /// </summary>
        xlAutomaticScale,
        xlCategoryScale,
        xlTimeScale
    }

    public enum XlScaleType
    {
        xlScaleLinear,
        xlScaleLogarithmic
    }

    public enum XlLegendPosition
    {
        /// <summary>
        /// These count from 0 here; in Office xlLegendPositionBottom is -4107 and
        /// xlLegendPositionCorner 2.
        /// </summary>
        xlLegendPositionCustom,
        xlLegendPositionBottom,
        xlLegendPositionCorner,
        xlLegendPositionLeft,
        xlLegendPositionRight,
        xlLegendPositionTop
    }

    public enum XlBarShape
    {
        xlBox,
        xlConeToPoint,
        xlConeToMax,
        xlCylinder,
        xlPyramidToPoint,
        xlPyramidToMax
    }

    public enum XlRowCol
    {
        /// <summary>
        /// In Office xlRows is 1 and xlColumns 2.
        /// </summary>
        xlRows,
        xlColumns
    }

    public enum XlDisplayBlanksAs
    {
        xlNotPlotted,
        xlZero,
        xlInterpolated
    }

    public enum PpDateTimeFormat
    {
        /// <summary>
        /// These count from 0 here; in PowerPoint ppDateTimeMdyy is 1 and ppDateTimeFigureOut 14.
        /// </summary>
        ppDateTimeMdyy,
        ppDateTimeddddMMMMddyyyy,
        ppDateTimedMMMMyyyy,
        ppDateTimeMMMMdyyyy,
        ppDateTimedMMMyy,
        ppDateTimeMMMMyy,
        ppDateTimeMMyy,
        ppDateTimeMMddyyHmm,
        ppDateTimeMMddyyhmmAMPM,
        ppDateTimeHmm,
        ppDateTimeHmmss,
        ppDateTimehmmAMPM,
        ppDateTimehmmssAMPM,
        ppDateTimeFigureOut,
        ppDateTimeFormatMixed = -2
    }

    public enum PpSlideShowAdvanceMode
    {
        ppSlideShowManualAdvance,
        ppSlideShowUseSlideTimings,
        ppSlideShowRehearseNewTimings
    }

    public enum PpSlideShowType
    {
        ppShowTypeSpeaker,
        ppShowTypeWindow,
        ppShowTypeKiosk
    }

    public enum PpSlideShowRangeType
    {
        /// <summary>
        /// In PowerPoint ppShowAll is 1, ppShowSlideRange 2 and ppShowNamedSlideShow 3.
        /// </summary>
        ppShowAll,
        ppShowNamedSlideShow,
        ppShowSlideRange
    }

    public enum PpPlaceholderType
    {
        /// <summary>
        /// These count from 0 here; in PowerPoint ppPlaceholderTitle is 1 and ppPlaceholderPicture
        /// 18.
        /// </summary>
        ppPlaceholderTitle,
        ppPlaceholderBody,
        ppPlaceholderCenterTitle,
        ppPlaceholderSubtitle,
        ppPlaceholderVerticalTitle,
        ppPlaceholderVerticalBody,
        ppPlaceholderObject,
        ppPlaceholderChart,
        ppPlaceholderBitmap,
        ppPlaceholderMediaClip,
        ppPlaceholderOrgChart,
        ppPlaceholderTable,
        ppPlaceholderSlideNumber,
        ppPlaceholderHeader,
        ppPlaceholderFooter,
        ppPlaceholderDate,
        ppPlaceholderVerticalObject,
        ppPlaceholderPicture,
        ppPlaceholderMixed = -2
    }

    public enum PpPrintRangeType
    {
        ppPrintAll = 1,
        ppPrintSelection = 2,
        ppPrintCurrent = 3,
        ppPrintSlideRange = 4,
        ppPrintNamedSlideShow = 5
    }

    public enum PpSlideSizeType
    {
        /// <summary>
        /// These count from 0 here; in PowerPoint ppSlideSizeOnScreen is 1 and
        /// ppSlideSizeOnScreen16x10 16.
        /// </summary>
        ppSlideSizeOnScreen,
        ppSlideSizeLetterPaper,
        ppSlideSizeA4Paper,
        ppSlideSize35MM,
        ppSlideSizeOverhead,
        ppSlideSizeBanner,
        ppSlideSizeCustom,
        ppSlideSizeLedgerPaper,
        ppSlideSizeA3Paper,
        ppSlideSizeB4ISOPaper,
        ppSlideSizeB5ISOPaper,
        ppSlideSizeB4JISPaper,
        ppSlideSizeB5JISPaper,
        ppSlideSizeHagakiCard,
        ppSlideSizeOnScreen16x9,
        ppSlideSizeOnScreen16x10
    }

    public enum PpBaselineAlignment
    {
        ppBaselineAlignBaseline,
        ppBaselineAlignTop,
        ppBaselineAlignCenter,
        ppBaselineAlignFarEast50,
        ppBaselineAlignAuto,
        ppBaselineAlignMixed = -2
    }

    public enum PpDirection
    {
        ppDirectionLeftToRight,
        ppDirectionRightToLeft,
        ppDirectionMixed = -2
    }

    public enum PpWindowState
    {
        /// <summary>
        /// These count from 0 here; in PowerPoint ppWindowNormal is 1.
        /// </summary>
        ppWindowNormal,
        ppWindowMinimized,
        ppWindowMaximized
    }

    public enum PpSlideShowState
    {
        ppSlideShowRunning,
        ppSlideShowPaused,
        ppSlideShowBlackScreen,
        ppSlideShowWhiteScreen,
        ppSlideShowDone
    }

    public enum PpTextStyleType
    {
        /// <summary>
        /// In PowerPoint ppDefaultStyle is 1, ppTitleStyle 2 and ppBodyStyle 3.
        /// </summary>
        ppTitleStyle,
        ppBodyStyle,
        ppDefaultStyle
    }

    // Charts: the stand-in's shapes hold none, but the parts' chart formatting names these.
    public enum XlMarkerStyle { xlMarkerStyleNone }
    public enum XlDataLabelPosition { xlLabelPositionBestFit }
    public enum XlChartElementPosition { xlChartElementPositionAutomatic }
    public enum XlDisplayUnit { xlHundreds }
    public enum XlTickLabelPosition { xlTickLabelPositionNextToAxis }
    public enum XlTickMark { xlTickMarkNone, xlTickMarkOutside }
    public enum XlAxisCrosses { xlAxisCrossesAutomatic }
    public enum XlTimeUnit { xlDays }
    public enum XlChartSplitType { xlSplitByPosition }
    public enum XlSizeRepresents { xlSizeIsArea }

    public enum PpShapeFormat
    {
        ppShapeFormatGIF = 0,
        ppShapeFormatJPG = 1,
        ppShapeFormatPNG = 2,
        ppShapeFormatBMP = 3,
        ppShapeFormatWMF = 4,
        ppShapeFormatEMF = 5
    }

    public enum PpPasteDataType
    {
        ppPasteDefault = 0,
        ppPastePNG = 6,
        ppPasteShape = 11
    }
}
