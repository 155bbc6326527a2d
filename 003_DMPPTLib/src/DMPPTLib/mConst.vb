' Holds library-wide constants: text prefixes and captions, numeric codes for script position and
' bullet style, and a SlideType enum. It also holds string names grouped by prefix into Formats,
' Position, Size, Holds and layout sets.
Namespace DMPPTLib
Module mConst
    Public Const dmFriendlyClue = " (Slide "
    Public Const dmppViewNormal = 9
    Public Const dmStdShapeImgPrefix = "ImgStd"
    Public Const dmStdSlideImgPrefix = "Slide"
    Public Const dmChartTemp = "Temp"
    Public Const dmXLUserDefined = 22

' Shape and Slide Constants must all be negative and should be sequential.

    Enum SlideType
        SlideMaster = -1
        TitleMaster = -2
    End Enum
    Public Const dmProjectName = "DMPPTLib"


    ''' <summary>
    ''' The three script values are ordered -1, 0, 1, so their sign alone distinguishes subscript,
    ''' normal and superscript.
    ''' </summary>
    Public Const dmScriptSubscript = -1
    Public Const dmScriptNormal = 0
    Public Const dmScriptSuperscript = 1


    ''' <summary>
    ''' Bullet codes run from 0 to 4 without gaps. dmBulletLAST repeats the highest value so loops
    ''' or range checks can use it as the upper bound, and it has to be raised if a style is added.
    ''' </summary>
    Public Const dmBulletNone = 0
    Public Const dmBulletBullet = 1
    Public Const dmBulletAlphaUCDot = 2
    Public Const dmBulletArabicDot = 3
    Public Const dmBulletRomanUCDot = 4
    Public Const dmBulletLAST = 4

    ''' <summary>
    ''' Each group pairs a shape name with a slide ID under a shared prefix. It adds extra names per
    ''' group: a file name for Formats, alignment flags for Position, and width and height flags for
    ''' Size.
    ''' </summary>
    Public Const dmTagPPTFormatsShapeName = "FormatsShape"
    Public Const dmTagPPTFormatsSlideID = "FormatsSlideID"
    Public Const dmTagPPTFormatsFileName = "FormatsFileName"

    Public Const dmTagPPTPositionShapeName = "PositionShape"
    Public Const dmTagPPTPositionSlideID = "PositionSlideID"
    Public Const dmTagPPTPositionAlignVert = "PosnAlignVert"
    Public Const dmTagPPTPositionVertByMid = "PosnVertByMid"
    Public Const dmTagPPTPositionAlignHoriz = "PosnAlignHoriz"
    Public Const dmTagPPTPositionHorizByMid = "PosnHorizByMid"

    Public Const dmTagPPTSizeShapeName = "SizeShape"
    Public Const dmTagPPTSizeSlideID = "SizeSlideID"
    Public Const dmTagPPTSizeDoWidth = "SizeWidth"
    Public Const dmTagPPTSizeDoHeight = "SizeHeight"

    Public Const dmTagPPTHoldsTitle = "HoldsTitle"
    Public Const dmTagPPTHoldsSubTitle = "HoldsSubTitle"
    Public Const dmTagPPTHoldsSectionTab = "HoldsSectionTab"
    ''' <summary>
    ''' The value spells "Subsection" with a lowercase s while the constant name does not, so
    ''' lookups must use the constant rather than retyping the text.
    ''' </summary>
    Public Const dmTagPPTHoldsSubSectionTab = "HoldsSubsectionTab"

    Public Const dmTagPPTExcludeFromLayout = "ExcludeFromLayout"
    Public Const dmTagPPTInOriginalLayoutID = "InOriginalLayoutID"
    Public Const dmTagPPTSlideLayout = "SlideLayout"

    Public Const DMShapeName = "DMShapeName"
    Public Const dmCompany = "RalroMex"
    Public Const dmPlainCaption = "BelreVo"

    Public Const dmRegPPTLibAvoidXLEvents = "PPTLibAvoidXLEvents"
    Public Const dmRegPPTLibAvoidXLEventsMAC = "PPTLibAvoidXLEventsMAC"
End Module
End Namespace
