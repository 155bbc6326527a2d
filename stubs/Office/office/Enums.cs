// Stands in for Office: shared enumerations that the parts' copies (ColorFormat, BulletFormat2) and the
// stand-in's shapes name. Their members come as callers need them.
namespace Microsoft.Office.Core
{
    /// <summary>
    /// Here RGB is 0 and scheme 1; Office numbers them 1 and 2, so values cast to or from int
    /// differ.
    /// </summary>
    public enum MsoColorType
    {
        msoColorTypeRGB = 0,
        msoColorTypeScheme = 1
    }

    /// <summary>
    /// Office numbers these otherwise: msoNotThemeColor 0, Dark1 to Light2 1 to 4, Accent1 to
    /// Accent6 5 to 10, Hyperlink 11, FollowedHyperlink 12, then Text1, Background1, Text2 and
    /// Background2 13 to 16.
    /// </summary>
    public enum MsoThemeColorIndex
    {
        msoThemeColorBackground1 = 0,
        msoThemeColorBackground2 = 1,
        msoThemeColorText1 = 2,
        msoThemeColorText2 = 3,
        msoThemeColorAccent1 = 4,
        msoThemeColorAccent2 = 5,
        msoThemeColorAccent3 = 6,
        msoThemeColorAccent4 = 7,
        msoThemeColorAccent5 = 8,
        msoThemeColorAccent6 = 9,
        msoThemeColorHyperlink = 10,
        msoThemeColorFollowedHyperlink = 11,
        msoThemeColorDark1 = 12,
        msoThemeColorLight1 = 13,
        msoThemeColorDark2 = 14,
        msoThemeColorLight2 = 15,
        msoNotThemeColor = 16,
        msoThemeColorMixed = -2
    }

    public enum MsoNumberedBulletStyle
    {
        msoBulletStyleMixed = -2,
        msoBulletAlphaLCPeriod = 0,
        msoBulletAlphaUCPeriod = 1,
        msoBulletArabicParenRight = 2,
        msoBulletArabicPeriod = 3,
        msoBulletRomanLCParenBoth = 4,
        msoBulletRomanLCParenRight = 5,
        msoBulletRomanLCPeriod = 6,
        msoBulletRomanUCPeriod = 7,
        msoBulletAlphaLCParenBoth = 8,
        msoBulletAlphaLCParenRight = 9,
        msoBulletAlphaUCParenBoth = 10,
        msoBulletAlphaUCParenRight = 11,
        msoBulletArabicParenBoth = 12,
        msoBulletArabicPlain = 13,
        msoBulletRomanUCParenBoth = 14,
        msoBulletRomanUCParenRight = 15,
        msoBulletSimpChinPlain = 16,
        msoBulletSimpChinPeriod = 17,
        msoBulletCircleNumDBPlain = 18,
        msoBulletCircleNumWDWhitePlain = 19,
        msoBulletCircleNumWDBlackPlain = 20,
        msoBulletTradChinPlain = 21,
        msoBulletTradChinPeriod = 22,
        msoBulletArabicAlphaDash = 23,
        msoBulletArabicAbjadDash = 24,
        msoBulletHebrewAlphaDash = 25,
        msoBulletKanjiKoreanPlain = 26,
        msoBulletKanjiKoreanPeriod = 27,
        msoBulletArabicDBPlain = 28,
        msoBulletArabicDBPeriod = 29,
        msoBulletThaiAlphaPeriod = 30,
        msoBulletThaiAlphaParenRight = 31,
        msoBulletThaiAlphaParenBoth = 32,
        msoBulletThaiNumPeriod = 33,
        msoBulletThaiNumParenRight = 34,
        msoBulletThaiNumParenBoth = 35,
        msoBulletHindiAlphaPeriod = 36,
        msoBulletHindiNumPeriod = 37,
        msoBulletKanjiSimpChinDBPeriod = 38,
        msoBulletHindiNumParenRight = 39,
        msoBulletHindiAlpha1Period = 40
    }

    /// <summary>
    /// Office gives None 0, Unnumbered 1, Numbered 2 and Picture 3; all four differ here.
    /// </summary>
    public enum MsoBulletType
    {
        msoBulletPicture = 0,
        msoBulletMixed = -2,
        msoBulletNumbered = 1,
        msoBulletNone = 2,
        msoBulletUnnumbered = 3
    }

    /// <summary>
    /// Office has Upward 2, Downward 3, VerticalFarEast 4 and Vertical 5, not the values given
    /// here.
    /// </summary>
    public enum MsoTextOrientation
    {
        msoTextOrientationHorizontal = 1,
        msoTextOrientationVertical = 2,
        msoTextOrientationVerticalFarEast = 3,
        msoTextOrientationUpward = 4,
        msoTextOrientationMixed = -2,
        msoTextOrientationDownward = 5,
        msoTextOrientationHorizontalRotatedFarEast = 6
    }

    /// <summary>
    /// Several values differ from Office, where Octagon is 6, RightTriangle 8 and Cross 11.
    /// </summary>
    public enum MsoAutoShapeType
    {
        msoShapeRectangle = 1,
        msoShapeParallelogram = 2,
        msoShapeTrapezoid = 3,
        msoShapeDiamond = 4,
        msoShapeRoundedRectangle = 5,
        msoShapeIsoscelesTriangle = 7,
        msoShapeOval = 9,
        msoShapeHexagon = 10,
        msoShapeRegularPentagon = 12,
        msoShapeHeart = 21,
        msoShapeLightningBolt = 22,
        msoShapeDoubleBracket = 25,
        msoShapeDoubleBrace = 26,
        msoShapeRightArrow = 33,
        msoShapeLeftArrow = 34,
        msoShapeUpArrow = 35,
        msoShapeDownArrow = 36,
        msoShape4pointStar = 91,
        msoShape5pointStar = 92,
        msoShapeRectangularCallout = 105,
        msoShape6pointStar = 147,
        msoShapeMathPlus = 163,
        msoShapeMathMinus = 164,
        msoShapeCloud = 179,
        msoShapeRightTriangle = 180,
        msoShapeOctagon = 181,
        msoShapeCross = 182,
        msoShapeLeftRightArrow = 183,
        msoShapeUpDownArrow = 184,
        msoShapeQuadArrow = 185,
        msoShapeLeftRightUpArrow = 186,
        msoShapeCube = 187,
        msoShapeBevel = 188,
        msoShapeCan = 189,
        msoShapeDonut = 190,
        msoShapeNoSymbol = 191,
        msoShapeBlockArc = 192,
        msoShapeSun = 193,
        msoShapeMoon = 194,
        msoShapeArc = 195,
        msoShapeBalloon = 196,
        msoShapeExplosion1 = 197,
        msoShapeExplosion2 = 198,
        msoShapeFlowchartProcess = 199,
        msoShapeFlowchartDecision = 200,
        msoShapeFlowchartData = 201,
        msoShapeFlowchartPredefinedProcess = 202,
        msoShapeFlowchartInternalStorage = 203,
        msoShapeFlowchartDocument = 204,
        msoShapeFlowchartMultidocument = 205,
        msoShapeFlowchartTerminator = 206,
        msoShapeFlowchartPreparation = 207,
        msoShapeFlowchartManualInput = 208,
        msoShapeFlowchartManualOperation = 209,
        msoShapeFlowchartConnector = 210,
        msoShapeFlowchartOffpageConnector = 211,
        msoShapeFlowchartPunchedTape = 212,
        msoShapeFlowchartSummingJunction = 213,
        msoShapeFlowchartOr = 214,
        msoShapeFlowchartCollate = 215,
        msoShapeFlowchartSort = 216,
        msoShapeFlowchartExtract = 217,
        msoShapeFlowchartMerge = 218,
        msoShapeFlowchartOfflineStorage = 219,
        msoShapeFlowchartMagneticDisk = 220,
        msoShapeFlowchartDisplay = 221,
        msoShapeFlowchartDelay = 222,
        msoShapeActionButtonCustom = 223,
        msoShapeActionButtonHome = 224,
        msoShapeActionButtonHelp = 225,
        msoShapeActionButtonInformation = 226,
        msoShapeActionButtonBackorPrevious = 227,
        msoShapeActionButtonForwardorNext = 228,
        msoShapeActionButtonBeginning = 229,
        msoShapeActionButtonEnd = 230,
        msoShapeActionButtonReturn = 231,
        msoShapeActionButtonDocument = 232,
        msoShapeActionButtonSound = 233,
        msoShapeActionButtonMovie = 234,
        msoShapeNotPrimitive = 235,
        msoShapeMixed = -2,
        msoShapeFoldedCorner = 236,
        msoShapeSmileyFace = 237,
        msoShapePlaque = 238,
        msoShapeLeftBracket = 239,
        msoShapeRightBracket = 240,
        msoShapeLeftBrace = 241,
        msoShapeRightBrace = 242,
        msoShapeBentArrow = 243,
        msoShapeUTurnArrow = 244,
        msoShapeLeftUpArrow = 245,
        msoShapeBentUpArrow = 246,
        msoShapeCurvedRightArrow = 247,
        msoShapeCurvedLeftArrow = 248,
        msoShapeCurvedUpArrow = 249,
        msoShapeCurvedDownArrow = 250,
        msoShapeStripedRightArrow = 251,
        msoShapeNotchedRightArrow = 252,
        msoShapePentagon = 253,
        msoShapeChevron = 254,
        msoShapeRightArrowCallout = 255,
        msoShapeLeftArrowCallout = 256,
        msoShapeUpArrowCallout = 257,
        msoShapeDownArrowCallout = 258,
        msoShapeLeftRightArrowCallout = 259,
        msoShapeUpDownArrowCallout = 260,
        msoShapeQuadArrowCallout = 261,
        msoShapeCircularArrow = 262,
        msoShapeFlowchartAlternateProcess = 263,
        msoShapeFlowchartCard = 264,
        msoShapeFlowchartStoredData = 265,
        msoShapeFlowchartSequentialAccessStorage = 266,
        msoShapeFlowchartDirectAccessStorage = 267,
        msoShape8pointStar = 268,
        msoShape16pointStar = 269,
        msoShape24pointStar = 270,
        msoShape32pointStar = 271,
        msoShapeUpRibbon = 272,
        msoShapeDownRibbon = 273,
        msoShapeCurvedUpRibbon = 274,
        msoShapeCurvedDownRibbon = 275,
        msoShapeVerticalScroll = 276,
        msoShapeHorizontalScroll = 277,
        msoShapeWave = 278,
        msoShapeDoubleWave = 279,
        msoShapeRoundedRectangularCallout = 280,
        msoShapeOvalCallout = 281,
        msoShapeCloudCallout = 282,
        msoShapeLineCallout1 = 283,
        msoShapeLineCallout2 = 284,
        msoShapeLineCallout3 = 285,
        msoShapeLineCallout4 = 286,
        msoShapeLineCallout1AccentBar = 287,
        msoShapeLineCallout2AccentBar = 288,
        msoShapeLineCallout3AccentBar = 289,
        msoShapeLineCallout4AccentBar = 290,
        msoShapeLineCallout1NoBorder = 291,
        msoShapeLineCallout2NoBorder = 292,
        msoShapeLineCallout3NoBorder = 293,
        msoShapeLineCallout4NoBorder = 294,
        msoShapeLineCallout1BorderandAccentBar = 295,
        msoShapeLineCallout2BorderandAccentBar = 296,
        msoShapeLineCallout3BorderandAccentBar = 297,
        msoShapeLineCallout4BorderandAccentBar = 298,
        msoShapeLeftRightRibbon = 299,
        msoShapeDiagonalStripe = 300,
        msoShapePie = 301,
        msoShapeNonIsoscelesTrapezoid = 302,
        msoShapeDecagon = 303,
        msoShapeHeptagon = 304,
        msoShapeDodecagon = 305,
        msoShape7pointStar = 306,
        msoShape10pointStar = 307,
        msoShape12pointStar = 308,
        msoShapeRound1Rectangle = 309,
        msoShapeRound2SameRectangle = 310,
        msoShapeRound2DiagRectangle = 311,
        msoShapeSnipRoundRectangle = 312,
        msoShapeSnip1Rectangle = 313,
        msoShapeSnip2SameRectangle = 314,
        msoShapeSnip2DiagRectangle = 315,
        msoShapeFrame = 316,
        msoShapeHalfFrame = 317,
        msoShapeTear = 318,
        msoShapeChord = 319,
        msoShapeCorner = 320,
        msoShapeMathMultiply = 321,
        msoShapeMathDivide = 322,
        msoShapeMathEqual = 323,
        msoShapeMathNotEqual = 324,
        msoShapeCornerTabs = 325,
        msoShapeSquareTabs = 326,
        msoShapePlaqueTabs = 327,
        msoShapeGear6 = 328,
        msoShapeGear9 = 329,
        msoShapeFunnel = 330,
        msoShapePieWedge = 331,
        msoShapeLeftCircularArrow = 332,
        msoShapeLeftRightCircularArrow = 333,
        msoShapeSwooshArrow = 334,
        msoShapeChartX = 335,
        msoShapeChartStar = 336,
        msoShapeChartPlus = 337,
        msoShapeLineInverse = 338
    }

    public enum MsoHorizontalAnchor
    {
        msoHorizontalAnchorMixed = -2,
        msoAnchorNone = 1,
        msoAnchorCenter = 2
    }

    public enum MsoConnectorType
    {
        msoConnectorTypeMixed = -2,
        msoConnectorStraight = 1,
        msoConnectorElbow = 2,
        msoConnectorCurve = 3
    }

    public enum MsoAutomationSecurity
    {
        msoAutomationSecurityLow = 1,
        msoAutomationSecurityByUI = 2,
        msoAutomationSecurityForceDisable = 3
    }

    public enum MsoVerticalAnchor
    {
        msoAnchorTop = 1,
        msoAnchorTopBaseline = 2,
        msoAnchorMiddle = 3,
        msoAnchorBottom = 4,
        msoAnchorBottomBaseLine = 5,
        msoVerticalAnchorMixed = -2
    }

    public enum MsoDocProperties
    {
        msoPropertyTypeNumber = 1,
        msoPropertyTypeBoolean = 2,
        msoPropertyTypeDate = 3,
        msoPropertyTypeString = 4,
        msoPropertyTypeFloat = 5
    }

    /// <summary>
    /// Office starts these at 1, with msoCalloutOne 1; here they start at 0.
    /// </summary>
    public enum MsoCalloutType
    {
        msoCalloutOne,
        msoCalloutTwo,
        msoCalloutThree,
        msoCalloutFour,
        msoCalloutMixed = -2
    }

    /// <summary>
    /// Office starts these at 1, with msoCalloutAngleAutomatic 1; here at 0.
    /// </summary>
    public enum MsoCalloutAngleType
    {
        msoCalloutAngleAutomatic,
        msoCalloutAngle30,
        msoCalloutAngle45,
        msoCalloutAngle60,
        msoCalloutAngle90,
        msoCalloutAngleMixed = -2
    }

    /// <summary>
    /// Office starts these at 1, with msoCalloutDropCustom 1; here at 0.
    /// </summary>
    public enum MsoCalloutDropType
    {
        msoCalloutDropCustom,
        msoCalloutDropTop,
        msoCalloutDropCenter,
        msoCalloutDropBottom,
        msoCalloutDropMixed = -2
    }

    /// <summary>
    /// These run 0, 1, 2 in declared order; Office has its own values, such as xlArea 1, xlPie 5
    /// and xlColumnClustered 51.
    /// </summary>
    public enum XlChartType
    {
        xlArea,
        xlAreaStacked,
        xlAreaStacked100,
        xlBarClustered,
        xlBarOfPie,
        xlBarStacked,
        xlBarStacked100,
        xlBubble,
        xlBubble3DEffect,
        xlColumnClustered,
        xlColumnStacked,
        xlColumnStacked100,
        xlConeBarClustered,
        xlConeBarStacked,
        xlConeBarStacked100,
        xlConeCol,
        xlConeColClustered,
        xlConeColStacked,
        xlConeColStacked100,
        xlCylinderBarClustered,
        xlCylinderBarStacked,
        xlCylinderBarStacked100,
        xlCylinderCol,
        xlCylinderColClustered,
        xlCylinderColStacked,
        xlCylinderColStacked100,
        xlDoughnut,
        xlDoughnutExploded,
        xlLine,
        xlLineMarkers,
        xlLineMarkersStacked,
        xlLineMarkersStacked100,
        xlLineStacked,
        xlLineStacked100,
        xlPie,
        xlPieExploded,
        xlPieOfPie,
        xlPyramidBarClustered,
        xlPyramidBarStacked,
        xlPyramidBarStacked100,
        xlPyramidCol,
        xlPyramidColClustered,
        xlPyramidColStacked,
        xlPyramidColStacked100,
        xlRadar,
        xlRadarFilled,
        xlRadarMarkers,
        xlStockHLC,
        xlStockOHLC,
        xlStockVHLC,
        xlStockVOHLC,
        xlSurface,
        xlSurfaceTopView,
        xlSurfaceTopViewWireframe,
        xlSurfaceWireframe,
        xlXYScatter,
        xlXYScatterLines,
        xlXYScatterLinesNoMarkers,
        xlXYScatterSmooth,
        xlXYScatterSmoothNoMarkers,
        xl3DArea,
        xl3DAreaStacked,
        xl3DAreaStacked100,
        xl3DBarClustered,
        xl3DBarStacked,
        xl3DBarStacked100,
        xl3DColumn,
        xl3DColumnClustered,
        xl3DColumnStacked,
        xl3DColumnStacked100,
        xl3DLine,
        xl3DPie,
        xl3DPieExploded
    }

    /// <summary>
    /// Office numbers these 1, 2 and 3; here they are 0, 1 and 2.
    /// </summary>
    public enum XlAxisType
    {
        xlCategory,
        xlValue,
        xlSeriesAxis
    }

    /// <summary>
    /// Office numbers msoReflectionType1 to 9 as 1 to 9; here the order is reversed, so
    /// msoReflectionType9 is 1 and msoReflectionType1 is 9.
    /// </summary>
    public enum MsoReflectionType
    {
        msoReflectionTypeNone,
        msoReflectionType9,
        msoReflectionType8,
        msoReflectionType7,
        msoReflectionType6,
        msoReflectionType5,
        msoReflectionType4,
        msoReflectionType3,
        msoReflectionType2,
        msoReflectionType1,
        msoReflectionTypeMixed = -2
    }

    /// <summary>
    /// msoShadow1 is 1 in Office and 0 here, so each value is one lower.
    /// </summary>
    public enum MsoShadowType
    {
        msoShadow1,
        msoShadow2,
        msoShadow3,
        msoShadow4,
        msoShadow5,
        msoShadow6,
        msoShadow7,
        msoShadow8,
        msoShadow9,
        msoShadow10,
        msoShadow11,
        msoShadow12,
        msoShadow13,
        msoShadow14,
        msoShadow15,
        msoShadow16,
        msoShadow17,
        msoShadow18,
        msoShadow19,
        msoShadow20,
        msoShadow21,
        msoShadow22,
        msoShadow23,
        msoShadow24,
        msoShadow25,
        msoShadow26,
        msoShadow27,
        msoShadow28,
        msoShadow29,
        msoShadow30,
        msoShadow31,
        msoShadow32,
        msoShadow33,
        msoShadow34,
        msoShadow35,
        msoShadow36,
        msoShadow37,
        msoShadow38,
        msoShadow39,
        msoShadow40,
        msoShadow41,
        msoShadow42,
        msoShadow43,
        msoShadowMixed = -2
    }

    /// <summary>
    /// Office gives Inner 1 and Outer 2; here they are 0 and 1.
    /// </summary>
    public enum MsoShadowStyle
    {
        msoShadowStyleInnerShadow,
        msoShadowStyleOuterShadow,
        msoShadowStyleMixed = -2
    }

    public enum MsoSoftEdgeType
    {
        msoSoftEdgeTypeNone,
        msoSoftEdgeType1,
        msoSoftEdgeType2,
        msoSoftEdgeType3,
        msoSoftEdgeType4,
        msoSoftEdgeType5,
        msoSoftEdgeType6,
        msoSoftEdgeTypeMixed = -2
    }

    /// <summary>
    /// Office starts at msoMaterialMatte 1; each value here is one lower.
    /// </summary>
    public enum MsoPresetMaterial
    {
        msoMaterialMatte,
        msoMaterialPlastic,
        msoMaterialMetal,
        msoMaterialWireFrame,
        msoMaterialMatte2,
        msoMaterialPlastic2,
        msoMaterialMetal2,
        msoMaterialWarmMatte,
        msoMaterialTranslucentPowder,
        msoMaterialPowder,
        msoMaterialDarkEdge,
        msoMaterialSoftEdge,
        msoMaterialClear,
        msoMaterialFlat,
        msoMaterialSoftMetal,
        msoPresetMaterialMixed = -2
    }

    /// <summary>
    /// Office starts at 1 with msoPattern5Percent; here it is 0.
    /// </summary>
    public enum MsoPatternType
    {
        msoPattern5Percent,
        msoPattern10Percent,
        msoPattern20Percent,
        msoPattern25Percent,
        msoPattern30Percent,
        msoPattern40Percent,
        msoPattern50Percent,
        msoPattern60Percent,
        msoPattern70Percent,
        msoPattern75Percent,
        msoPattern80Percent,
        msoPattern90Percent,
        msoPatternCross,
        msoPatternDarkDownwardDiagonal,
        msoPatternDarkHorizontal,
        msoPatternDarkUpwardDiagonal,
        msoPatternDarkVertical,
        msoPatternDashedDownwardDiagonal,
        msoPatternDashedHorizontal,
        msoPatternDashedUpwardDiagonal,
        msoPatternDashedVertical,
        msoPatternDiagonalBrick,
        msoPatternDiagonalCross,
        msoPatternDivot,
        msoPatternDottedDiamond,
        msoPatternDottedGrid,
        msoPatternDownwardDiagonal,
        msoPatternHorizontal,
        msoPatternHorizontalBrick,
        msoPatternLargeCheckerBoard,
        msoPatternLargeConfetti,
        msoPatternLargeGrid,
        msoPatternLightDownwardDiagonal,
        msoPatternLightHorizontal,
        msoPatternLightUpwardDiagonal,
        msoPatternLightVertical,
        msoPatternNarrowHorizontal,
        msoPatternNarrowVertical,
        msoPatternOutlinedDiamond,
        msoPatternPlaid,
        msoPatternShingle,
        msoPatternSmallCheckerBoard,
        msoPatternSmallConfetti,
        msoPatternSmallGrid,
        msoPatternSolidDiamond,
        msoPatternSphere,
        msoPatternTrellis,
        msoPatternUpwardDiagonal,
        msoPatternVertical,
        msoPatternWave,
        msoPatternWeave,
        msoPatternWideDownwardDiagonal,
        msoPatternWideUpwardDiagonal,
        msoPatternZigZag,
        msoPatternMixed = -2
    }

    /// <summary>
    /// Office numbers these 1 to 7 in this order; here 0 to 6.
    /// </summary>
    public enum MsoGradientStyle
    {
        msoGradientHorizontal,
        msoGradientVertical,
        msoGradientDiagonalUp,
        msoGradientDiagonalDown,
        msoGradientFromCorner,
        msoGradientFromTitle,
        msoGradientFromCenter,
        msoGradientMixed = -2
    }

    /// <summary>
    /// Office gives Preset 1 and UserDefined 2; here 0 and 1.
    /// </summary>
    public enum MsoTextureType
    {
        msoTexturePreset,
        msoTextureUserDefined,
        msoTextureTypeMixed = -2
    }

    public enum MsoTextureAlignment
    {
        msoTextureTopLeft,
        msoTextureTop,
        msoTextureTopRight,
        msoTextureLeft,
        msoTextureCenter,
        msoTextureRight,
        msoTextureBottomLeft,
        msoTextureBottom,
        msoTextureBottomRight,
        msoTextureAlignmentMixed = -2
    }

    /// <summary>
    /// Office numbers Solid to Picture 1 to 6; here 0 to 5.
    /// </summary>
    public enum MsoFillType
    {
        msoFillSolid,
        msoFillPatterned,
        msoFillGradient,
        msoFillTextured,
        msoFillBackground,
        msoFillPicture,
        msoFillMixed = -2
    }

    /// <summary>
    /// Office numbers these 1 to 4; here 0 to 3.
    /// </summary>
    public enum MsoGradientColorType
    {
        msoGradientOneColor,
        msoGradientTwoColors,
        msoGradientPresetColors,
        msoGradientMultiColor,
        msoGradientColorMixed = -2
    }

    /// <summary>
    /// Office gives Single 1, ThinThin 2, ThinThick 3, ThickThin 4 and ThickBetweenThin 5; order
    /// and values differ here.
    /// </summary>
    public enum MsoLineStyle
    {
        msoLineSingle,
        msoLineThickBetweenThin,
        msoLineThinThick,
        msoLineThickThin,
        msoLineThinThin,
        msoLineStyleMixed = -2
    }

    /// <summary>
    /// Office numbers Solid to SysDashDot 1 to 12; here 0 to 11.
    /// </summary>
    public enum MsoLineDashStyle
    {
        msoLineSolid,
        msoLineSquareDot,
        msoLineRoundDot,
        msoLineDash,
        msoLineDashDot,
        msoLineDashDotDot,
        msoLineLongDash,
        msoLineLongDashDot,
        msoLineLongDashDotDot,
        msoLineSysDash,
        msoLineSysDot,
        msoLineSysDashDot,
        msoLineDashStyleMixed = -2
    }

    /// <summary>
    /// Office gives None 1, Triangle 2, Open 3, Stealth 4, Diamond 5 and Oval 6; order and values
    /// differ here.
    /// </summary>
    public enum MsoArrowheadStyle
    {
        msoArrowheadNone,
        msoArrowheadTriangle,
        msoArrowheadStealth,
        msoArrowheadDiamond,
        msoArrowheadOval,
        msoArrowheadOpen,
        msoArrowheadStyleMixed = -2
    }

    /// <summary>
    /// Office starts at msoArrowheadShort 1; here at 0.
    /// </summary>
    public enum MsoArrowheadLength
    {
        msoArrowheadShort,
        msoArrowheadLengthMedium,
        msoArrowheadLong,
        msoArrowheadLengthMixed = -2
    }

    /// <summary>
    /// Office starts at msoArrowheadNarrow 1; here at 0.
    /// </summary>
    public enum MsoArrowheadWidth
    {
        msoArrowheadNarrow,
        msoArrowheadWidthMedium,
        msoArrowheadWide,
        msoArrowheadWidthMixed = -2
    }

    /// <summary>
    /// Office gives Horizontal 1 and Vertical 2; here 0 and 1.
    /// </summary>
    public enum MsoOrientation
    {
        msoOrientationHorizontal,
        msoOrientationVertical,
        msoOrientationMixed = -2
    }

    /// <summary>
    /// Office numbers these 1 to 4; here 0 to 3.
    /// </summary>
    public enum MsoPictureColorType
    {
        msoPictureAutomatic,
        msoPictureGrayscale,
        msoPictureBlackAndWhite,
        msoPictureWatermark,
        msoPictureMixed = -2
    }

    /// <summary>
    /// Office numbers Left to JustifyLow 1 to 7; here 0 to 6.
    /// </summary>
    public enum MsoParagraphAlignment
    {
        msoAlignLeft,
        msoAlignCenter,
        msoAlignRight,
        msoAlignJustify,
        msoAlignDistribute,
        msoAlignThaiDistribute,
        msoAlignJustifyLow,
        msoAlignMixed = -2
    }

    public enum MsoBaselineAlignment
    {
        msoBaselineAlignTop,
        msoBaselineAlignBaseline,
        msoBaselineAlignCenter,
        msoBaselineAlignAuto,
        msoBaselineAlignFarEast50,
        msoBaselineAlignMixed = -2
    }

    /// <summary>
    /// msoLanguageIDNoProofing is 1024 in Office; here it is 1.
    /// </summary>
    public enum MsoLanguageID
    {
        msoLanguageIDNone,
        msoLanguageIDNoProofing,
        msoLanguageIDMixed = -2
    }

    /// <summary>
    /// Office gives LeftToRight 1 and RightToLeft 2; here 0 and 1.
    /// </summary>
    public enum MsoTextDirection
    {
        msoTextDirectionLeftToRight,
        msoTextDirectionRightToLeft,
        msoTextDirectionMixed = -2
    }

    public enum MsoTextUnderlineType
    {
        msoNoUnderline,
        msoUnderlineWords,
        msoUnderlineSingleLine,
        msoUnderlineDoubleLine,
        msoUnderlineHeavyLine,
        msoUnderlineDottedLine,
        msoUnderlineDottedHeavyLine,
        msoUnderlineDashLine,
        msoUnderlineDashHeavyLine,
        msoUnderlineDashLongLine,
        msoUnderlineDashLongHeavyLine,
        msoUnderlineDotDashLine,
        msoUnderlineDotDashHeavyLine,
        msoUnderlineDotDotDashLine,
        msoUnderlineDotDotDashHeavyLine,
        msoUnderlineWavyLine,
        msoUnderlineWavyHeavyLine,
        msoUnderlineWavyDoubleLine,
        msoUnderlineMixed = -2
    }

    public enum MsoAutoSize
    {
        msoAutoSizeNone,
        msoAutoSizeShapeToFitText,
        msoAutoSizeTextToFitShape,
        msoAutoSizeMixed = -2
    }

    public enum MsoFontLanguageIndex
    {
        msoThemeLatin,
        msoThemeEastAsian,
        msoThemeComplexScript
    }

    public enum MsoThemeColorSchemeIndex
    {
        msoThemeDark1,
        msoThemeLight1,
        msoThemeDark2,
        msoThemeLight2,
        msoThemeAccent1,
        msoThemeAccent2,
        msoThemeAccent3,
        msoThemeAccent4,
        msoThemeAccent5,
        msoThemeAccent6,
        msoThemeHyperlink,
        msoThemeFollowedHyperlink
    }

    public enum MsoFileDialogType
    {
        msoFileDialogOpen = 1,
        msoFileDialogSaveAs = 2,
        msoFileDialogFilePicker = 3,
        msoFileDialogFolderPicker = 4
    }

    public enum MsoPresetGradientType
    {
        msoPresetGradientMixed = -2
    }

    public enum MsoTextCaps
    {
        msoCapsMixed = -2,
        msoNoCaps = 0,
        msoSmallCaps = 1,
        msoAllCaps = 2
    }

    public enum MsoTextStrike
    {
        msoStrikeMixed = -2,
        msoNoStrike = 0,
        msoSingleStrike = 1,
        msoDoubleStrike = 2
    }

    public enum MsoDistributeCmd
    {
        msoDistributeHorizontally = 0,
        msoDistributeVertically = 1
    }

    public enum MsoAlignCmd
    {
        msoAlignLefts = 0,
        msoAlignCenters = 1,
        msoAlignRights = 2,
        msoAlignTops = 3,
        msoAlignMiddles = 4,
        msoAlignBottoms = 5
    }

    public enum MsoZOrderCmd
    {
        msoBringToFront = 0,
        msoSendToBack = 1,
        msoBringForward = 2,
        msoSendBackward = 3,
        msoBringInFrontOfText = 4,
        msoSendBehindText = 5
    }

    public enum MsoScaleFrom
    {
        msoScaleFromTopLeft = 0,
        msoScaleFromMiddle = 1,
        msoScaleFromBottomRight = 2
    }
}
