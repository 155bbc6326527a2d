Module mConst

    '********************
    'General
    '********************
    Public Const dmCompany As String = "RalroMex"
    Public Const dmDefInstallDir As String = "C:\Program Files\BelreVo\RalroMex" 'Default installation directory for all RalroMex products

    '********************
    'Product CodeNames
    '********************
    Public Const dmProductCodeNamesCommon As String = "Common"

    Public Const dmPlainCaption As String = "BelreVo"

    'Interface names
    Public Const dmIPublic As String = "iPublic"

    ''' <summary>
    ''' This is appended after a message, so it starts with a space. The two literals join with a
    ''' double space between the sentences.
    ''' </summary>
    Public Const dmCantLoadSuffix As String = " from DMCOMOffice.dll.  The application will not be loaded." & "  For assistance, please contact technical support."
    Public Const dmDIHotKeys As String = "diHotKeys"
    Public Const dmFolderFiles As String = "Files"
    Public Const dmProdManagerFileName As String = "RalroMex Product Manager.exe"

    '******************************
    'Product's ProductCodeName value
    '******************************
    Public Const dmDMCOMOfficeCodeName As String = "DMCOMOffice"

    '********************
    'Product's ClientProdId values
    '********************
    Public Const dmDMCOMOfficeClientProdID As String = "E2CEE4FB-F70D-47B5-96D9-66EE23248ACD"


    '********************
    'DM Release Info Values
    '********************
    Public Const dmBuildMonth As Short = 6
    Public Const dmBuildDay As Short = 18
    Public Const dmBuildYear As Short = 2007

    Public Const dmExpirationMonth As Short = 1
    Public Const dmExpirationDay As Short = 31
    Public Const dmExpirationYear As Short = 2009

    Public Const dmTrialPeriod As Integer = 60
    Public Const dmUpdateInterval As Integer = 30   'how often to check for updates

    'DM events
    Public Const dmInitStart As String = "init_start"
    Public Const dmInitEnd As String = "init_end"

    '********************
    'DM Registry Info
    '********************
    Public Const dmEntRegID As String = "2EE3B736-E8EE-4385-87AE-76F43B86E520"

    '----------------------
    ' FastTrack
    '----------------------

    Public Const dmProductNamesFastTrack As String = "FastTrack"    'case sensitive
    Public Const dmProductFullNamesFastTrack As String = "RalroMex FastTrack"  'case sensitive
    ''' <summary>
    ''' FastTrackDispatcher looks up the literal "FastTrack" in Products, and it matches this code
    ''' name. Keep the two identical.
    ''' </summary>
    Public Const dmProductCodeNamesFastTrack As String = "FastTrack"    'case sensitive

    Public Const dmDLLNamesFastTrack As String = "DMFastTrack" 'case sensitive
    Public Const dmDLLDistFoldersFastTrack As String = "FastTrackXL" 'case sensitive
    Public Const dmClientProdIDsFastTrack As String = "9255AB0E-CC97-4B37-A0FF-4D53A7393C34"

    ' BelreVo Licensing Log Codes:
    '   1048579 Add SDM to Excel
    '   1048580 Add BelreVo Toolbar to excel
    '   1048581 Add PresLink to PPt

    '----------------------
    ' ToolPack
    '----------------------

    Public Const dmProductNamesToolPack As String = "ToolPack" 'case sensitive
    Public Const dmProductFullNamesToolPack As String = "RalroMex ToolPack"    'case sensitive
    ''' <summary>
    ''' ModelingDispatcher looks up "ModelingToolPack" in Products, and it matches this code name.
    ''' Change both strings together.
    ''' </summary>
    Public Const dmProductCodeNamesToolPack As String = "ModelingToolPack" 'case sensitive

    Public Const dmDLLNamesToolPack As String = "DMModelingToolPack"  'case sensitive
    Public Const dmDLLDistFoldersToolPack As String = "ModelingToolPack"  'case sensitive
    Public Const dmClientProdIDsToolPack As String = "85AE603F-5422-4551-A70A-744E7C4A8070"

    '----------------------
    ' XLink
    '----------------------
    Public Const dmProductCodeNamesXLink As String = "SourceDocumentManager"  'case sensitive
    ''' <summary>
    ''' XLinkDispatcher looks up "SourceDocumentManager", the code name above, in Products. A
    ''' mismatch makes every XLink command get Nothing.
    ''' </summary>
    Public Const dmProductFullNamesXLink As String = "RalroMex SourceDocumentManager" 'case sensitive

    Public Const dmDLLNamesXLink As String = "BelroRen"  'case sensitive
    Public Const dmDLLDistFoldersXLink As String = "XLink"  'case sensitive
    Public Const dmClientProdIDsXLink As String = "EC88AF69-9DC2-4EC6-9FCE-5C0188529DEE"

    '----------------------
    ' PresLink
    '----------------------
    Public Const dmProductNamesPresLink As String = "PresLink" 'case sensitive
    Public Const dmProductFullNamesPresLink As String = "RalroMex PresLink" 'case sensitive
    ''' <summary>
    ''' PresLinkDispatcher looks up "PresLink", the same text as this code name.
    ''' </summary>
    Public Const dmProductCodeNamesPresLink As String = "PresLink" 'case sensitive

    Public Const dmDLLNamesPresLink As String = "TalnoNia"  'case sensitive
    Public Const dmDLLDistFoldersPresLink As String = "PresLink"  'case sensitive
    Public Const dmClientProdIDsPresLink As String = "A948E6D3-6C4E-4b0e-A6AC-27285A535ED7"

    '****************************
    'Registry value names
    '****************************

    Public Const dmRegTiptoeTerminate As String = "TiptoeTerminate"
    Public Const dmRegInstallDir As String = "InstallDir"
    Public Const dmRegSkipCreateWkb As String = "SkipCreateWkb"
    Public Const dmRegCreateWkbIfHidden As String = "CreateWkbIfHidden"

    Public Const dmRegLoadIfInSafeMode As String = "LoadIfInSafeMode"  'OK
    Public Const dmRegDontLoadIfEmbedded As String = "DontLoadIfEmbedded"  'OK
    Public Const dmRegLoadIfCreateObj As String = "LoadIfCreateObj"  'OK
    Public Const dmRegLoadAlwaysIfVisible As String = "LoadAlwaysIfVisible"  'OK
    Public Const dmRegLoadNeverIfHidden As String = "LoadNeverIfHidden"  'OK

    Public Const dmRegConsolidateMenus As String = "ConsolidateMenus"
    Public Const dmRegConsolidateMenusMAC As String = "ConsolidateMenusMAC"
    Public Const dmRegDMMenuCaption As String = "DMMenuCaption"
    Public Const dmRegDMMenuCaptionMAC As String = "DMMenuCaptionMAC"
    Public Const dmRegShowCoiHandlerPopup As String = "ShowCoiHandlerPopup"
    Public Const dmRegReplaceNativeExcelOps As String = "ReplaceNativeExcelOps"

    '****************************
    'Setting names
    '****************************

    Public Const dmSettingPPTPrefix As String = "RalroMex."

    'from FastTrack
    Public Const dmRegBlackFonts As String = "BlackFonts"
    Public Const dmRegBlackFontsMAC As String = "BlackFontsMAC"
    Public Const dmRegPictureFontColor As String = "PictureFontColor"
    Public Const dmRegPictureFontColorMAC As String = "PictureFontColorMAC"
    ''' <summary>
    ''' Built on the PPT prefix, this gives "RalroMex.PPTBlackFont". The ribbon XML in
    ''' DispatcherBase uses these two names as the pressed and swatch setting names.
    ''' </summary>
    Public Const dmSettingFontColorOnImportChecked As String = dmSettingPPTPrefix & "PPTBlackFont"
    Public Const dmSettingPictureFontColorOnImportChecked As String = dmSettingPPTPrefix & "PPTPictureFontColor"

    ' Panel settings from PresLInkXL
    Public Const dmSettingPrefix As String = "RalroMex."
    ''' <summary>
    ''' dmSettingPrefix has the same text as dmSettingPPTPrefix but is a separate constant, so
    ''' changing one leaves keys built on the other unchanged. This one gives
    ''' "RalroMex.PresLinkXL.IsAdmin".
    ''' </summary>
    Public Const dmSettingIsAdmin As String = dmSettingPrefix & "PresLinkXL.IsAdmin"
    Public Const dmSettingShowCleanUpNames As String = dmSettingPrefix & "PresLinkXL.ShowCleanUpNames"
    Public Const dmSettingExportMSGraphVisible As String = dmSettingPrefix & "PresLinkXL.ExportMSGraphVisible"

    Public Const dmCaptionSuffix As String = ".Caption"
    Public Const dmCompleteCaptionSuffix As String = ".CompleteCaption"
    Public Const dmShortcutTextSuffix As String = ".ShortcutText"

    '****************************************
    'Actions IDs for ActionsLib public actions
    '****************************************

    ' These are actually defined in ActionsLibPublic, rather than the XML resource files (RensaLor_NET.xml, etc)
    Public Const dmActionIDUnloadAddIn = "RalroMexExcel.UnloadAddIn"

    Public Const dmRegCheckForTemplateUpdates As String = "TU"
End Module
