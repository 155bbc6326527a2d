' Supplies the library's fixed values as module-level constants: registry key and value names,
' file and folder names, XML element and attribute names, product and installer names, slot
' numbers for per-file and per-label arrays, locate result codes, content and color codes, and
' message fragments that callers join into full sentences. The only logic is three
' name-translation functions that read one private dictionary mapping current application names to
' older ones, plus a wrapper that returns a folder path from EvtaTra. Apart from the public
' dmLocalMachine field, nothing here holds state that changes, and no call order is required.
Option Explicit On
Option Strict On

Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods

''' <summary>
''' Members of a Module are shared and can be used unqualified by any code that sees the module.
''' Const values are copied into the code that uses them when that code is compiled, so after
''' changing one, every assembly that references it has to be rebuilt to pick up the new value.
''' </summary>
Public Module mConst

    '$ Read-only Constants

    '       Company names
    Public Const dmCompany = "RalroMex"
    ''' <summary>
    ''' dmBelreVo holds the same text as dmPlainCaption but is a separate literal, so editing one
    ''' leaves the other unchanged.
    ''' </summary>
    Public Const dmBelreVo = "BelreVo"

    '       Product/Component Names
    Public Const dmLibName = "VB Library"
    Public Const dmLibVersion = "2.0"
    ''' <summary>
    ''' dmLibFullName is written out in full instead of being built from the constants around it; it
    ''' reads as dmBelreVo, a space, dmLibName, " v." and dmLibVersion. A version change therefore
    ''' has to edit both dmLibVersion and this line.
    ''' </summary>
    Public Const dmLibFullName = "BelreVo VB Library v.2.0"

    '       Caption Constants
    Public Const dmPlainCaption = "BelreVo"
    ''' <summary>
    ''' dmFullCaption ends with a spaced double dash so a window title can be appended directly:
    ''' dmFullCaption &amp; "Settings" gives the plain caption text followed by " -- Settings".
    ''' dmPlainCaption is the form with nothing appended.
    ''' </summary>
    Public Const dmFullCaption = "BelreVo -- "

    '       File/folder names
    Public Const dmAuxFileFolderName = "\Files\"
    ''' <summary>
    ''' dmAuxFileFolderName and dmImageFolderName start and end with a backslash, so they join
    ''' straight onto a directory path that has no trailing separator: "C:\Data" &amp;
    ''' dmAuxFileFolderName gives "C:\Data\Files\". dmBackupFolderName carries no separators, so a
    ''' separator has to be supplied when it is joined to a path.
    ''' </summary>
    Public Const dmBackupFolderName = "Backup"
    Public Const dmImageFolderName = "\Images\"
    Public Const dmHotKeyFileName = "HotKeysXL.xml"                                                    '$ Name of installed hotkey file --DM CorpDev added XL to the end of name to avoid conflict with FastTrack
    Public Const dmDefHotKeyFileName = "MyHotKeysXL.xml"                                               '$ Name of user-customized hotkey file
    Public Const dmUserHotKeyFileSubFolder = "RalroMex\Common"                                  '$ Subfolder of App Data folder
    ''' <summary>
    ''' The installed subfolder is dmUserHotKeyFileSubFolder with "\Files" added, kept as a separate
    ''' literal, so renaming the common folder means editing both constants. Both are relative paths
    ''' with no leading backslash and only make sense placed under a base folder.
    ''' </summary>
    Public Const dmInstalledHotKeyFileSubFolder = "RalroMex\Common\Files"                 '$ Name of subfolder for installed Hotkey file goes under c:\program files (or \program files (x86)) folder
    ''' <summary>
    ''' The suffix already includes the extension, so it replaces an extension rather than following
    ''' one: a base name "Excel" gives "Excel_OFF.txt".
    ''' </summary>
    Public Const dmOffFileSuffix = "_OFF.txt"                                                                 '$ Suffix of file which signifies DM system turned off
    ''' <summary>
    ''' A .NET custom date format: four-digit year, then two-digit month (capital MM; lower-case mm
    ''' would mean minutes) and two-digit day, separated by dots. Because the fields run from
    ''' largest to smallest with fixed widths, folder names built with it sort in date order as
    ''' plain text, and each calendar day yields exactly one name.
    ''' </summary>
    Public Const dmBackupFileDateFormat = "yyyy.MM.dd"                                             '$ Date format used in Backup directory (determines backup frequency at factory)

    ''' <summary>
    ''' These identifiers are opaque strings compared as text; the two differ from each other and
    ''' from dmXMLVersion, so a stored value shows which of the three it is. Changing any one of
    ''' them makes previously stored copies stop matching.
    ''' </summary>
    Public Const dmXMLVersKeys = "FB15837C-4AD9-4f72-A286-802E4D124358"
    Public Const dmXMLVersHotKeys = "A96B14F9-5726-40ce-B3A9-5823050E453A"

    '       Product names
    Public Const dmProductNamesFastTrack = "FastTrack"
    ' ₪ Changed on 2/17/09 for FT sep
    Public Const dmProductNamesFastTrackXL = "FastTrack"
    ''' <summary>
    ''' dmProductNamesFastTrack, dmProductNamesFastTrackXL and dmProductNamesFastTrackWord all hold
    ''' the same text, so a comparison against any of them also matches the other two. Code that has
    ''' to tell those variants apart must use the matching dmProductCodeNames constants, whose
    ''' values differ.
    ''' </summary>
    Public Const dmProductNamesFastTrackWord = "FastTrack"
    ''' <summary>
    ''' dmProductNamesSpreadsheetTools and dmProductNamesExternalLinking are also keys of
    ''' MigrationApplicationNames further down, so changing their text changes which names
    ''' GetOldApplicationName recognizes and which names GetNewApplicationName and BelreVoAppNames
    ''' return.
    ''' </summary>
    Public Const dmProductNamesSpreadsheetTools = "Spreadsheet Tools"
    Public Const dmProductNamesExternalLinking = "External Linking"
    Public Const dmProductNamesPresentationLinking = "Presentation Linking"
    Public Const dmProductNamesBelreVoTools = "BelreVoTools"    '  no longer used but someday may be (as core product)
    Public Const dmProductNamesPresLink = "PresLink"                 ' PresLink product (combines PowerPoint Linking, Word Linking, and Excel->PPT Linking) 
    ''' <summary>
    ''' The three application-specific dmProductNamesPresLink constants share one value with
    ''' dmProductNamesPresLink. Unlike the dmProductCodeNamesFastTrack constants, the matching
    ''' dmProductCodeNamesPresLink constants are also all identical, so neither table separates
    ''' these variants.
    ''' </summary>
    Public Const dmProductNamesPresLinkPPT = "PresLink"
    Public Const dmProductNamesPresLinkWord = "PresLink"
    Public Const dmProductNamesPresLinkXL = "PresLink"
    ''' <summary>
    ''' dmProductNamesKB, dmProductNamesModelingToolPack and dmProductNamesAnnotator use underscores
    ''' where the display names above use spaces, so any text compared against them must use the
    ''' underscore form exactly.
    ''' </summary>
    Public Const dmProductNamesKB = "Knowledge_Base"
    Public Const dmProductNamesModelingToolPack = "Modeling_ToolPack"
    ''' <summary>
    ''' dmProductNamesXLink holds the same text as dmProductCodeNamesXLink, one of the few pairs
    ''' where the display name and the installer code name are equal.
    ''' </summary>
    Public Const dmProductNamesXLink = "SourceDocumentManager"          'visible fact data manager now mostly files shared with Source document manager 
    Public Const dmProductNamesAnnotator = "Chart_Annotator"
    ''' <summary>
    ''' The value is in upper case with an underscore and equals
    ''' dmProductCodeNamesProductivitySuite, another case where the display table and the installer
    ''' table agree.
    ''' </summary>
    Public Const dmProductNamesProductivitySuite = "PRODUCTIVITY_SUITE"        ' Productivity Suite tools (FastTrack, KB)

    'names used when building installer packages
    Public Const dmProductCodeNamesFastTrack = "FastTrack"
    ' ₪ Changed on 3/10/09.  Changed to XL.  If we add FT to other applications, we will come up with more code names.
    Public Const dmProductCodeNamesFastTrackXL = "FastTrackXL"
    ''' <summary>
    ''' The dmProductCodeNames table differs from dmProductNames even where the constant names line
    ''' up: dmProductCodeNamesFastTrackXL does not equal dmProductNamesFastTrackXL. A code name
    ''' therefore cannot stand in where a display name is compared, or the other way round.
    ''' </summary>
    Public Const dmProductCodeNamesFastTrackWord = "FastTrackWord"
    Public Const dmProductCodeNamesFMS = "FMS"
    Public Const dmProductCodeNamesPresLink = "PresLink"   'note no longer used (should delete if nothing else is using it)
    Public Const dmProductCodeNamesPresLinkPPT = "PresLink"   'on process of changing meaning
    Public Const dmProductCodeNamesPresLinkWord = "PresLink"
    Public Const dmProductCodeNamesPresLinkXL = "PresLink"
    ''' <summary>
    ''' The code name runs the words together, while dmProductNamesKB separates them with an
    ''' underscore; dmProductCodeNamesModelingToolPack differs from its display name in the same
    ''' way.
    ''' </summary>
    Public Const dmProductCodeNamesKB = "KnowledgeBase"
    Public Const dmProductCodeNamesModelingToolPack = "ModelingToolPack"
    Public Const dmProductCodeNamesXLink = "SourceDocumentManager"
    ''' <summary>
    ''' dmProductCodeNamesAnnotator shares no text with dmProductNamesAnnotator, so neither can be
    ''' derived from the other.
    ''' </summary>
    Public Const dmProductCodeNamesAnnotator = "DMAnnotate"
    ''' <summary>
    ''' The XLink family has separate installer names with IE, App and XL endings, while
    ''' dmProductCodeNamesXLink itself repeats the display-name text.
    ''' </summary>
    Public Const dmProductCodeNamesXLinkIE = "XLinkIE"
    Public Const dmProductCodeNamesXLinkApp = "XLinkApp"  'note contains all code from XLinkOP and XLinkXL (even though we sell them as separate products)
    Public Const dmProductCodeNamesXLinkXL = "XLinkXL"      'not yet deployed with installer  (too risky!)
    Public Const dmProductCodeNamesProductivitySuite = "PRODUCTIVITY_SUITE"        ' Productivity Suite tools (FastTrack, KB)
    Public Const dmProductCodeNamesSidebar = "Sidebar"  'not used yet
    Public Const dmProductCodeNamesReSlideAI = "ReSlideAI"  'not used currently

    '       Validity constants
    Public Const dmValidityDisableHotkeys = "DisableHotkeys"
    ''' <summary>
    ''' dmValidityDisableHotkeys holds the same text as the registry value name dmRegDisableHotkeys.
    ''' They are separate literals, so editing one leaves the other unchanged.
    ''' </summary>
    Public Const dmValidityInternalUser = "InternalUser"

    '       Custom app
    Public Const dmCustomApp = "Custom"

    '       Registry section names
    Public Const dmToolbarButton = "Toolbar/Menu Button"
    ' ₪ Added on 2/17/09 for FT sep
    Public Const dmBelreVoCategory = "BelreVo Tools"

    '$ Registry constants
    Public dmLocalMachine As Integer
    ''' <summary>
    ''' The constant is the predefined HKEY_LOCAL_MACHINE handle &amp;H80000002 read as a signed
    ''' 32-bit Integer: 2147483650 minus 2^32 gives -2147483646. The public field dmLocalMachine
    ''' declared just before it has no initializer, so it holds 0 until some code assigns it, and as
    ''' a module field it is a single value shared by the whole program.
    ''' </summary>
    Public Const dmRegLocalMachine = -2147483646 ' &H80000002
    Public Const dmRegDummyValName = "FDSDummy"
    Public Const dmRegDummyValValue = "temp"

    '                                                                                                   ********** Keys
    '$                                                                                                      ----- Keys directly under HKEY_LOCAL_MACHINE
    Public Const dmRegKeySoftware = "SOFTWARE"
    Public Const dmRegKeySystem = "SYSTEM"
    ''' <summary>
    ''' These key paths are relative to HKEY_LOCAL_MACHINE and carry no leading backslash.
    ''' dmRegKeyboardToggleKey is dmRegKeyboardLayout with "\Toggle" added, as its own literal.
    ''' Registry key names are compared without regard to case, so the capitals do not matter for
    ''' lookups.
    ''' </summary>
    Public Const dmRegKeyboardLayout = "KEYBOARD LAYOUT"
    '                                                                                                      ----- Keys under HKEY_LOCAL_MACHINE\SOFTWARE
    '$                                                                                                      ----- Keys under HKEY_LOCAL_MACHINE\SOFTWARE\BelreVo
    Public Const dmRegKeyCompany = "SOFTWARE\BelreVo\RalroMex"                           '$ Key under SOFTWARE\BelreVo in which all other keys/values are stored
    ''' <summary>
    ''' dmRegKeyCompanyPreslink is dmRegKeyCompany plus one more segment, and dmRegKeyCompany is
    ''' dmRegKeyBelreVo plus one more segment. Each is a separate literal, so moving the company key
    ''' means editing all three.
    ''' </summary>
    Public Const dmRegKeyCompanyPreslink = "SOFTWARE\BelreVo\RalroMex\PresLink"                           '$ Key under SOFTWARE\BelreVo\PresLink subfolder (for Hamburg, Berlin, etc.) in which all other keys/values are stored
    ' ₪ Added on 2/17/09 for FT sep
    Public Const dmRegKeyBelreVo = "SOFTWARE\BelreVo"
    '                                                                                                      ----- Keys directly under HKEY_LOCAL_MACHINE\KEYBOARD LAYOUT
    Public Const dmRegKeyboardToggleKey = "KEYBOARD LAYOUT\Toggle"

    '                                                                                            ********** Values
    '$                                                                                                      ----- Values in HKEY_LOCAL_MACHINE\SOFTWARE\BelreVo\RalroMex
    Public Const dmRegUpdateInterval = "V"
    ' ₪ Changed on 3/2/09, 4/20/09
    Public Const dmRegEntered = "Entered"
    ''' <summary>
    ''' Some value names are single letters ("V", "P", and later "B") while others are full words.
    ''' Each is matched as an exact name under its key, and registry value names ignore case, so
    ''' only the spelling matters.
    ''' </summary>
    Public Const dmRegAdminPassword = "P"
    Public Const dmRegEventsOn = "EventsOn"
    Public Const dmRegCheckSysKeysOnInit = "CheckSysKeysOnInit"
    Public Const dmRegAdminUserDataPath = "AdminUserDataPath"
    ''' <summary>
    ''' dmRegDefAdminUserDataPath is dmRegAdminUserDataPath with a Def prefix. The two are distinct
    ''' value names, so reading one never returns what was written to the other;
    ''' dmRegDefUserDataPath further down is a third, separate name.
    ''' </summary>
    Public Const dmRegDefAdminUserDataPath = "DefAdminUserDataPath"
    Public Const dmRegAdminHotkeysDir = "AdminHotkeysDir"
    Public Const dmRegHelpPath = "HelpPath"
    Public Const dmRegAutoLoadDefaultHotKeys = "AutoLoadDefaultHotKeys"
    Public Const dmRegHideDetail = "HideDetail"
    Public Const dmRegAvoidMSLicense = "AvoidMSLicense"
    Public Const dmRegEnableHotkeySort = "EnableHotkeySort"
    ''' <summary>
    ''' The suffix is MAC here but Mac in dmRegMigrateUserFilesOnFirstRunMac. Registry lookups
    ''' ignore the difference, but any ordinary string comparison against these names has to copy
    ''' the casing exactly.
    ''' </summary>
    Public Const dmRegEnableHotkeySortMAC = "EnableHotkeySortMAC"
    Public Const dmRegMigrateUserFilesOnFirstRun = "MigrateUserFilesOnFirstRun"
    Public Const dmRegMigrateUserFilesOnFirstRunMac = "MigrateUserFilesOnFirstRunMac"
    Public Const dmRegRalroMexMigratedFlag = "RalroMexMigratedFlag"

    '                                                                                                        ----- Values in
    '                                                                                                              HKEY_LOCAL_MACHINE\SOFTWARE\BelreVo\RalroMex
    '                                                                                                              and
    '                                                                                                              HKEY_CURRENT_USER\SOFTWARE\BelreVo\RalroMex
    '$                                                                                                              and
    '                                                                                                              HKEY_USERS\.DEFAULT\SOFTWARE\BelreVo
    Public Const dmRegPresLinkServerTemplatesDir = "ServerTemplatesDir"
    ''' <summary>
    ''' The heading lists these value names under several hives, so the same name can be read from
    ''' the machine key, the current-user key or the default-user key, and the hive chosen decides
    ''' which stored value is returned.
    ''' </summary>
    Public Const dmRegUseCacheDirForUserFiles = "UseCacheDirForUserFiles"
    Public Const dmRegDefUserDataPath = "DefUserDataPath"
    Public Const dmRegDefLocalTemplatesPathMAC = "DefLocalTemplatesPathMAC"

    Public Const dmRegCheckForDialogsOnEnter = "CheckForDialogsOnEnter"
    ' ₪ This constant isn't listed on the product settings page, but is used by XLink
    Public Const dmRegLocalAppPathPrefix = "LocalAppPathPrefix"
    Public Const dmRegDisableHotkeys = "DisableHotkeys"
    Public Const dmRegHKAllowMultiThreads = "HKAllowMultiThreads"
    Public Const dmRegCurrentRegion = "CurrentRegion"
    Public Const dmRegReplaceNativeExcelOps = "ReplaceNativeExcelOps"
    ''' <summary>
    ''' This is a subkey name, not a value name, and it contains a space. dmRegBelreVoFileLocations
    ''' repeats the same text after dmRegKeyBelreVo, so the two must change together.
    ''' </summary>
    Public Const dmRegSubKeyFileLocations = "File Locations"

    '                                                                                                       ----- Values in
    '                                                                                                                gHKLM = HKEY_LOCAL_MACHINE, gHKCU = HKEY_CURRENT_USER
    '                                                                                                                and (shortcut code; long code)
    '                                                                                                                     - (dmRegKeyWord; dmRegKeyWord\dmRegSubKeyVariousFileLocations)

    '                                                                                                                ----- key
    Public Const dmRegBelreVoFileLocations = "SOFTWARE\BelreVo\File Locations"
    '                                                                                                                ----- value names
    Public Const dmRegBelreVoInstallDir = "ProgramDir"

    '  no longer used constants 12/06/2022
    Public Const dmRegFlexibleLinkingPath = "FlexibleLinkingPath"

    '$ Values in HKEY_LOCAL_MACHINE\SOFTWARE\BelreVo\RalroMex\PresLink & HKEY_CURRENT_USER\SOFTWARE\BelreVo\RalroMex\PresLink

    '    values in HKEY_CURRENT_USER\SOFTWARE\BelreVo\RalroMex
    Public Const dmRegUseWindowsRegionalSettings = "UseWindowsRegionalSettings"
    ''' <summary>
    ''' dmRegUseWindowsRegionalSettings and dmRegSilentMode are listed for the current-user key
    ''' only, unlike the group that the heading places under several hives.
    ''' </summary>
    Public Const dmRegSilentMode = "SilentMode"

    '$ MasterPassword
    Public Const dmMasterPassword = "<MASTER_PASSWORD>"
    Public Const dmDefaultAdminPassword = "<DEFAULT_ADMIN_PASSWORD>"

    '$ Directory Name Extensions
    '                This extension to the DirName property of the application object
    '                gives the help directory
    Public Const dmHelpFolderName = "\Help\"

    '$ Club Ent Name Extensions
    '                This extension to the root portion of the applications sub dir
    '                under the windows Start Menu
    Public Const dmStartMenuProgramsFolderExt = "\Start Menu\Programs"

    '$ Web Site URL Names
    Public Const dmCompanyCoreURL = "www.vendor.example"
    ''' <summary>
    ''' dmCompanyURL is dmCompanyCoreURL with a scheme in front and a slash at the end, kept as a
    ''' second literal, so the two have to be edited together.
    ''' </summary>
    Public Const dmCompanyURL = "http://www.vendor.example/"

    '$ Custom macro routes
    Public Const dmRegActiveTemplate = "ActiveTemplate"
    ''' <summary>
    ''' dmFolderDefaultTemplate and dmResource00DMT both contain a space, which any path or command
    ''' line built from them has to allow for.
    ''' </summary>
    Public Const dmFolderDefaultTemplate = "Default Template"
    Public Const dmResource00DMT = "RalroMex Templating"

    '$ Select Fill Formatting separate module constants
    '   paintbrush style sub part (keep in CF tab order)
    Public Const dmRegLastFillColor = "LastFillColor"
    Public Const dmRegLastTextColor = "LastTextColor"
    Public Const dmRegLastBorderColor = "LastBorderColor"
    ''' <summary>
    ''' dmNoColor is -2. Visual Basic RGB color values are never negative, so this marker cannot
    ''' collide with a real color; dmColorTransparent and dmColorUnchanged use the same approach
    ''' with -5001 and -5002.
    ''' </summary>
    Public Const dmNoColor = -2
    Public Const dmNoColorColor = 15658729      '$   No color inside VB, but white outside

    '$ Hot Key constants
    '       Product names
    Public Const dmProductNamesHotKeys = "Common"
    ''' <summary>
    ''' dmProductNamesHotKeys and dmProductNamesCommon hold the same text, so they compare equal
    ''' wherever either is used.
    ''' </summary>
    Public Const dmProductNamesCommon = "Common"
    Public Const dmRegistry = "Registry"
    ''' <summary>
    ''' dmPresLinkRegistry is dmRegistry with one path segment added, kept as a separate literal.
    ''' </summary>
    Public Const dmPresLinkRegistry = "Registry\PresLink"

    '       Product display names
    Public Const dmProductDiplayNamesHotKeys = "Hot Keys" ' 9/29/09 changed

    ' ₪ Added on 11/26/08
    Public Const dmProductNamesAutoColor = "AutoColor"
    '       User permission level constants
    ' ₪ Changed on 3/2/09.  Note that KB Hot Keys are in "B" registry for compatibility with KB
    Public Const dmRegKBHotKeysChecked = "B"
    ''' <summary>
    ''' Unlike most value names here, this one contains a space, so it must be kept as one string
    ''' and never split on spaces.
    ''' </summary>
    Public Const dmRegUserEmail = "User Email"

    '$ Hot Key XML constants
    '       Section names
    Public Const dmHotKeysTag = "HotKeys"
    ''' <summary>
    ''' XML element and attribute names are case-sensitive, so these must match the hotkey files
    ''' exactly: "HotKey" and "Hotkey" are different elements. dmHotKeysTag and dmHotKeyTag differ
    ''' only by the final s, as do dmKeysTag and dmKeyTag.
    ''' </summary>
    Public Const dmHotKeyTag = "HotKey"
    Public Const dmKeysTag = "Keys"
    Public Const dmKeyTag = "Key"

    '       Key constants
    Public Const dmKeyName = "Name"
    ''' <summary>
    ''' These name the parts of one key entry. dmKeyName holds the same text as gcNameAttr, and
    ''' dmKeyTag and gcKeyNode are both "Key", so the two groups of XML constants overlap.
    ''' </summary>
    Public Const dmKeyMod = "Mod"
    Public Const dmKeyVKey = "VKey"
    Public Const dmKeyExcel = "Excel"
    Public Const dmKeyAdmin = "Admin"

    '$ Macro constants
    '       Section names
    Public Const dmMacrosTag = "Macros"
    Public Const dmMacroTag = "Macro"
    Public Const dmMacroFriendlyName = "FriendlyName"
    ''' <summary>
    ''' The constant dmMacroDefault stands for the element name "DefaultKey"; match files against
    ''' the value, not the identifier.
    ''' </summary>
    Public Const dmMacroDefault = "DefaultKey"
    Public Const dmMacroCategory = "Category"
    Public Const dmMacroImportance = "Importance"
    Public Const dmMacroApplication = "Application"
    Public Const dmMacroHowToTryIt = "HowToTryIt"
    Public Const dmMacroComments = "Comments"
    Public Const dmMacroIndex = "Index"
    Public Const dmMacroPermanentName = "PermanentName"
    Public Const dmMacroActionID = "ActionID"

    '       Hotkey file constants
    Public Const dmEmptyHotKeyFilePath = "NONE"

    '       Fact data manager constants
    Public Const dmLinkedItemWizardViewFilePathInfo = "  Select a linked item to view its source file path/name here"

    '$ Core Product XML constants
    '       XML attribute constant
    Public Const gcKeyNode = "Key"      'GetXMLNodeText resolves to <Key>
    Public Const gcNameAttr = "Name"    'GetXMLNodeText resolves to <Key Name="...">
    Public Const gcMacroAttr = "Macro"  'GetXMLNodeText resolves to <Key Macro="...">
    Public Const gcAppAttr = "App"      'GetXMLNodeText resolves to <Key App="...">
    Public Const gcDisabledAttr = "Disabled"      'GetXMLNodeText resolves to <Key Disabled="...">
    Public Const gcHotKeyAttr = "HotKey"      'GetXMLNodeText resolves to <Key HotKey="...">

    '$  Signifies that the XML version has not changed
    Public Const dmXMLVersion = "C591227E-C126-49DE-B816-0EB840665770"

    '$ General Constants
    Public Const dmUnchanged = "Unchanged"
    ''' <summary>
    ''' dmUnchanged and dmUserDefined are text markers compared as exact strings; dmUserDefined
    ''' contains a space.
    ''' </summary>
    Public Const dmUserDefined = "User Defined"

    Public Const dmTagAny = "\ANY"

    '$ Sheet Name for exported excel file (while reading from the file)
    Public Const dmExportFileSheetName = "Sheet1"

    '        Constants for making use of dmActionID Property in Manager
    Public Const dmActionIDPrefixPPT = "RalroMexPowerPoint"
    ''' <summary>
    ''' The three prefixes share the same leading text and differ only in the application word, and
    ''' none is the start of another. A StartsWith test against them therefore identifies at most
    ''' one application.
    ''' </summary>
    Public Const dmActionIDPrefixXL = "RalroMexExcel"
    Public Const dmActionIDPrefixWord = "RalroMexWord"

    '******************************************************************************************
    '
    '   Constants for Shared libraries
    '
    '******************************************************************************************
    '$ Special tags that are appended to names (targeted Ranges) in Excel
    Public Const dmTagXLBDM = "_bdm"
    ''' <summary>
    ''' dmTagXLBDM is a suffix: a range named "Sales" becomes "Sales_bdm". It starts with an
    ''' underscore, which Excel allows in defined names, so the tagged name stays legal.
    ''' </summary>
    Public Const dmTagXLAutoFriendly = "Auto-generated range name"

    '$ filters for common dialogs
    Public Const dmFilterAll = "All Files (*.*)" & vbNullChar & "*.*"
    ''' <summary>
    ''' Common-dialog filters pair a description with a pattern list, separated by a null character
    ''' (vbNullChar). dmFilterAll is "All Files (*.*)", a null, then "*.*". Patterns are separated
    ''' by semicolons. The &amp; operator on constants is evaluated at compile time, so these remain
    ''' constants.
    ''' </summary>
    Public Const dmFilterPPT = "PowerPoint Files (*.ppt;*.pot)" & vbNullChar & "*.ppt;*.pot;*.pptx;*.pptm;*.potx;*.potm"
    ''' <summary>
    ''' The dialog matches files only on the part after the null; the text before it is only shown
    ''' to the user.
    ''' </summary>
    Public Const dmFilterXL = "Excel Files (*.xls;*.xlt;*.xlsm;*.xlsb;*.xlsx;*xltx)" & vbNullChar & "*.xls;*.xlt;*.xlsm;*.xlsb;*.xlsx;*.xltx"

    '******************************************************************************************
    '
    '   Enumerations
    '
    '******************************************************************************************

    Public Enum EditSourceWindowMode
        ''' <summary>
        ''' Import and Export take the default underlying values 0 and 1 in declaration order, so
        ''' inserting a member before Export renumbers it, and any stored or compared number changes
        ''' with it.
        ''' </summary>
        Import
        Export
    End Enum

    '******************************************************************************************
    '
    '   SRC FILE CONSTANTS
    '
    '******************************************************************************************
    '       Source file array constants
    Public Const dmSrcFileAppType = 0
    ''' <summary>
    ''' Slot numbers into a per-source-file array, running from 0 to 22 with no gaps. dmSrcFileLAST
    ''' equals the highest slot, so an array declared with it as its upper bound has 23 entries. A
    ''' new field takes slot 23, and dmSrcFileLAST has to be raised to match.
    ''' </summary>
    Public Const dmSrcFileUID = 1
    Public Const dmSrcFileName = 2
    Public Const dmSrcFilePathLocal = 3
    Public Const dmSrcFilePathNet = 4
    Public Const dmSrcFilePathActive = 5
    Public Const dmSrcFileDescription = 6
    Public Const dmSrcFileLMs = 7
    Public Const dmSrcFileOpenedFile = 8
    Public Const dmSrcFileBlankName = 9
    Public Const dmSrcFileXLCalc = 10
    Public Const dmSrcFileXLAlerts = 11
    Public Const dmSrcFileXLSaveCalc = 12
    Public Const dmSrcFileChangedCalcs = 13
    Public Const dmSrcFileLoadedLMs = 14
    Public Const dmSrcFileLocateResult = 15
    Public Const dmSrcFilePathOfOpenConflictFile = 16
    Public Const dmSrcFileUseBestGuessIfLandmarkNA = 17
    Public Const dmSrcFileAutoUseBestGuess = 18
    Public Const dmSrcFileUpdateStoredLinkForBestGuess = 19
    Public Const dmSrcFileAltFileName = 20
    Public Const dmSrcFileDontPromptAltFileName = 21
    ''' <summary>
    ''' The lower-case s in dmsrcFileFileUIDOfOpenConflictFile does not matter: Visual Basic
    ''' identifiers are case-insensitive, so code may spell it either way.
    ''' </summary>
    Public Const dmsrcFileFileUIDOfOpenConflictFile = 22
    ' ₪ Added on 11/15/05 for XLink 1.2 Enhancements.  If add to end of array, automatically initialized in DMS_InitVars in other array positions
    Public Const dmSrcFileLAST = 22

    '		DM Labels Properties Constants
    Public Const dmSrcLMFileType = 0
    ''' <summary>
    ''' Slot numbers for a per-label array, 0 to 24, with dmSrcLMLAST equal to the highest slot.
    ''' Several names parallel the dmSrcFile set but sit at different numbers: the file name is 3
    ''' here and 2 there, and the locate result is 2 here and 15 there. The two sets are not
    ''' interchangeable.
    ''' </summary>
    Public Const dmSrcLMFileUID = 1
    Public Const dmSrcLMLocateResult = 2
    Public Const dmSrcLMFileName = 3
    Public Const dmSrcLMPath = 4
    Public Const dmSrcLMFriendly = 5
    Public Const dmSrcLMNameConcat = 6
    Public Const dmSrcLMPrimary = 7
    Public Const dmSrcLMDetail = 8
    Public Const dmSrcLMDMSheetSlide = 9
    Public Const dmSrcLMAddrActual = 10
    Public Const dmSrcLMAddrAdjusted = 11
    Public Const dmSrcLMLastUpdate = 12
    Public Const dmSrcLMText = 13
    Public Const dmSrcLMFileDescrip = 14
    Public Const dmSrcLMSkipBlanks = 15
    ''' <summary>
    ''' dmSrcLMSkipBlankRows shares slot 15 with dmSrcLMSkipBlanks, so writing either one overwrites
    ''' the other; dmSrcLMSkipBlankCols has its own slot, 16.
    ''' </summary>
    Public Const dmSrcLMSkipBlankRows = 15
    Public Const dmSrcLMSkipBlankCols = 16
    Public Const dmSrcLMInstance = 17
    Public Const dmSrcLMPathOfOpenConflictFile = 18
    Public Const dmSrcLMUpdateWithConflictPath = 19
    Public Const dmSrcLMFileUIDOfOpenConflictFile = 20
    Public Const dmSrcLMValue = 21
    Public Const dmSrcLMDestType = 22
    Public Const dmSrcLMSourceData = 23
    Public Const dmSrcLMHeaderRows = 24
    ' ₪ Added on 11/15/05 for XLink 1.2 Enhancements.  If add to end of array, automatically initialized in DMS_InitVars in other array positions
    Public Const dmSrcLMLAST = 24

    '$ Landmark locate result constants
    Public Const dmLocateOKIfResolveByAddrButNeedBmp = -8
    ''' <summary>
    ''' Every value below zero has a name starting dmLocateOK, and dmLocateUninit is 0. A sign test
    ''' therefore separates the dmLocateOK family from the rest. The numbers are not continuous, so
    ''' a range check across the positive codes would also cover numbers that have no name.
    ''' </summary>
    Public Const dmLocateOKIfResolveByAddr = -7
    Public Const dmLocateOKWrongPath_UpdateLinks = -6
    Public Const dmLocateOKWrongPath_LinksStet = -5
    Public Const dmLocateOKButOldVers = -4
    Public Const dmLocateOKButNeedBmp = -2
    Public Const dmLocateOK = -1
    ''' <summary>
    ''' 0 is the default value of an Integer, so a result variable that was never assigned reads as
    ''' dmLocateUninit.
    ''' </summary>
    Public Const dmLocateUninit = 0
    Public Const dmLocateNoSlide = 1
    Public Const dmLocateNoPres = 2
    Public Const dmLocateNoShapeSel = 3
    Public Const dmLocateNoLinks = 4
    Public Const dmLocateSrcAppNA = 5
    Public Const dmLocateFoundWrongPath = 6
    Public Const dmLocateFileNA = 7
    Public Const dmLocateLandmarkNA = 8
    Public Const dmLocateNoRangeSel = 9
    Public Const dmLocateNetworkNA = 10
    Public Const dmLocateNotSaved = 11
    Public Const dmLocateReadOnly = 12
    Public Const dmLocateExpired = 13
    Public Const dmLocateDMSNA = 14
    Public Const dmLocateCheckedOut = 15
    Public Const dmLocateCopyProblem = 16
    Public Const dmLocateInPrevBookmark = 17
    ' ₪ Added on 11/15/05 for XLink 1.2 Enhancements.  However, the specific enhancement wasn't released in 1.2
    Public Const dmLocateNotLatestDMSVers = 18
    Public Const dmLocateNotFullScale = 19
    Public Const dmLocateWayTooBig = 20
    ' ₪ Added on 3/20/06 for XLink 1.3 Enhancements.
    Public Const dmLocateInWordTable = 21
    Public Const dmLocateWordTableProblem = 22
    Public Const dmLocateWordVertMergeTable = 23
    Public Const dmLocateWordHasSel = 25
    Public Const dmLocateCantPasteOverSel = 26
    ' ₪ Added on 5/10/06 for XLink 1.3.
    Public Const dmLocateUnknownError = 27
    ' ₪ Added on 7/14/06 for XLink 1.3.
    Public Const dmLocateCancelled = 28
    ' ₪ Added on 8/17/06 for XLink 1.4.
    Public Const dmLocateChartObject = 29
    ' ₪ Added on 9/6/06 for XLink 1.4.
    Public Const dmLocateChartCorrupt = 30
    '   Added on 9/29/06 for XLink 1.4/Word Shekel
    Public Const dmLocateInWordTextBox = 31
    '   Added 5/7/07 for Shekel 3/Libra 1 
    Public Const dmLocateOnHiddenWks = 32
    Public Const dmLocateOnHiddenChartSheet = 33
    '   Added for Shekel/Libra 1
    Public Const dmLocateAllRowsHidden = 34
    Public Const dmLocateAllColsHidden = 35
    '   Added for FT Word
    Public Const dmLocateCantUpdateText = 36
    '   Added for Shekel 4
    Public Const dmLocateHiddenGeneric = 37
    '   Added for Libra1
    Public Const dmLocateNoChartSel = 38
    '   Added for Libra1
    Public Const dmLocateSingleCellSel = 39
    Public Const dmLocateRangeSel = 40
    Public Const dmLocateInPrevPPTTextLink = 41
    Public Const dmLocatePPTHasTextSel = 42
    Public Const dmLocateWordNotOpen = 43
    '   Added for Bronze
    Public Const dmLocateNoEmbWordTable = 44
    Public Const dmLocateWordIsInIE = 45
    Public Const dmLocateClipboardIssue = 46
    Public Const dmLocateXPDupeChartIssue = 47
    'Added for Jelly
    Public Const dmLocateAccessDenied = 48
    'Added for Bronze 1.4.1
    Public Const dmLocateNestedWordTable = 49
    'Added for Bronze 1.5
    Public Const dmLocateCantPPTMetaFile = 50
    'Added for Starfire 2.2
    Public Const dmLocateMultipleEmbWdItems = 51
    'Added for Starfire 2.5 [48206]
    Public Const dmLocateXLStateError = 58
    'Added for Starfire 2.5 [48571]
    Public Const dmLocateVersionsMismatch = 59
    '   Added for Starfire 2.4
    Public Const dmLocateProtectedDoc = 60
    Public Const dmLocateXLClosed = 61
    Public Const dmLocateXLHiddenWnds = 62
    Public Const dmLocateXLMultiWnds = 63
    Public Const dmLocateEmbDocx = 64
    'Added for Starfire 2.10 - Defect: 63657 -> JIRA-1001
    Public Const dmLocateNoDMSWriteAccess = 65
    Public Const dmLocatePPTCopyFailed = 66
    Public Const dmLocateXLCopyFailed = 67
    Public Const dmLocateCantExportXLRange = 68
    Public Const dmLocateMSGraphDataImportFailed = 69
    Public Const dmLocateCantKillWordTempFile = 70
    Public Const dmLocateErrorRebuildingWordTable = 71
    Public Const dmLocatePPTCantEmbedWordDoc = 72
    Public Const dmLocateCantCreateWordTempFile = 73
    'Added for Starfire 2.11 (JIRA-1447)
    Public Const dmLocateGroupedChartSel = 74
    Public Const dmLocateInvalidVersionPowerPointTable = 75
    Public Const dmLocateInvalidExportIntoLinkedPowerPointTable = 76
    Public Const dmLocateInvalidExportAsTextIntoMultipleCells = 77
    Public Const dmLocateInvalidExportAsTextIntoLinkedPowerPointTable = 78
    Public Const dmLocateXLCopyFailedNew2016ChartAsChartSheet = 79
    Public Const dmLocateSingleRowSel = 80
    'Added for Starfire 2.12
    Public Const dmLocateRequestTimeout = 81
    Public Const dmLocateDataServiceRequestFailed = 82
    'DMG defect 186 fix -> JIRA-1136
    Public Const dmLimaAuthenticationFailed = 84
    'Added for Starfire 2.14 (JIRA-1641)
    Public Const dmLocateSharePointFileNA = 83
    ''' <summary>
    ''' dmLimaAuthenticationFailed = 84 sits between dmLocateSharePointFileNA (83) and
    ''' dmLocateNoGroupSel (85) and shares their numbering despite its different prefix. Any new
    ''' locate code has to avoid 84 as well as the dmLocate values.
    ''' </summary>
    Public Const dmLocateNoGroupSel = 85

    '$ Linked source apps
    Public Const dmSrcAppTypeXL = 1
    ''' <summary>
    ''' Source application types start at 1, so no type uses 0, the Integer default. Each
    ''' application gets an Open and a Std code. These numbers differ from the dmSrcFileType codes
    ''' with similar names (PPTOpen is 2 here but 3 there), so one set cannot be passed where the
    ''' other is expected.
    ''' </summary>
    Public Const dmSrcAppTypePPTOpen = 2
    Public Const dmSrcAppTypePPTStd = 3
    Public Const dmSrcAppTypeWordOpen = 4
    Public Const dmSrcAppTypeWordStd = 5
    Public Const dmSrcAppTypeXLOpen = 6
    ' ₪ Added on 11/1/07 for FastTrack Excel (XLink 1.4)
    Public Const dmSrcAppTypeXLStd = 7
    ' ₪ Added on 11/15/05 for XLink 1.2 Enhancements
    Public Const dmSrcAppTypeIE = 8

    ''' <summary>
    ''' Edit-slot numbers: the three original fields are 0 to 2, dmLMEditDeleted is 3, and each new
    ''' field sits four above its original (FullName 0 to 4, Friendly 1 to 5, Addr 2 to 6).
    ''' </summary>
    Public Const dmLMEditOrigFullName = 0
    Public Const dmLMEditOrigFriendly = 1
    Public Const dmLMEditOrigAddr = 2
    Public Const dmLMEditDeleted = 3
    Public Const dmLMEditNewFullName = 4
    Public Const dmLMEditNewFriendly = 5
    Public Const dmLMEditNewAddr = 6

    ''' <summary>
    ''' dmSrcFileTypeUnchanged is 0, the Integer default. The content kinds run from 1 to 5, and
    ''' dmSrcFileTypeHTML jumps to 9, so a range test from 1 to 5 excludes the HTML type.
    ''' </summary>
    Public Const dmSrcFileTypeUnchanged As Integer = 0
    Public Const dmSrcFileTypeXLRanges As Integer = 1
    Public Const dmSrcFileTypeXLCharts As Integer = 2
    Public Const dmSrcFileTypePPTOpen As Integer = 3
    Public Const dmSrcFileTypePPTStd As Integer = 4
    Public Const dmSrcFileTypeXLGroups As Integer = 5
    ' ₪ Added on 11/15/05 for XLink 1.2 Enhancements
    Public Const dmSrcFileTypeHTML As Integer = 9

    '******************************************************************************************
    '
    '   Tag Types
    '
    '******************************************************************************************
    '        These constants map to all existing tag types
    Public Const dmTristateMixed = -5002

    '        Activation status of labels
    Public Const dmActivateNo As Integer = 0
    ''' <summary>
    ''' dmActivateNo is 0, so an Integer that was never assigned reads as not activated; Actual and
    ''' Adjusted are 1 and 2.
    ''' </summary>
    Public Const dmActivateActual As Integer = 1
    Public Const dmActivateAdjusted As Integer = 2

    '       Possible content types for objects
    Public Const dmDestNothing As Integer = -1
    ''' <summary>
    ''' dmDestNothing is -1 and dmDestUnchanged is 0, while the named content kinds run from 1 to 8,
    ''' so a positive value shows that one of the named kinds was chosen.
    ''' </summary>
    Public Const dmDestUnchanged As Integer = 0
    Public Const dmDestDMShape As Integer = 1
    Public Const dmDestEmbXLS As Integer = 2
    Public Const dmDestEmbXLC As Integer = 3
    Public Const dmDestMSGraph As Integer = 4
    Public Const dmDestText As Integer = 5
    Public Const dmDestEmbWord As Integer = 6
    ' ₪ Added on 2/14/08 for PPT 2007
    Public Const dmDestXL07Chart As Integer = 7
    ' ₪ Added on 1/23/12.
    Public Const dmDestPowerPointTable As Integer = 8

    '        Subscript, Superscript, and Normal
    Public Const dmScriptSubscript As Integer = -1
    ''' <summary>
    ''' dmScriptSubscript and dmScriptSuperscript are -1 and 1 around dmScriptNormal at 0, so the
    ''' sign alone tells lowered, normal or raised text.
    ''' </summary>
    Public Const dmScriptNormal As Integer = 0
    Public Const dmScriptSuperscript As Integer = 1

    '$ Border constants
    Public Const dmXLBorderLeft = 0
    ''' <summary>
    ''' Zero-based border positions in left, top, right, bottom order. They are this module's own
    ''' numbers, not the values of Excel's XlBordersIndex enumeration, so they have to be translated
    ''' before they can index Excel's Borders collection.
    ''' </summary>
    Public Const dmXLBorderTop = 1
    Public Const dmXLBorderRight = 2
    Public Const dmXLBorderBottom = 3

    ''' <summary>
    ''' In Visual Basic color values red is the lowest byte, so &amp;HFF is pure red. The hex
    ''' literal &amp;H80000005 sets the top bit and so reads as the negative Integer -2147483643;
    ''' values with that bit set are the Visual Basic system-color form rather than an RGB color.
    ''' </summary>
    Public Const dmVBRed As Integer = &HFF
    Public Const dmVBWindowBackground As Integer = &H80000005
    ''' <summary>
    ''' dmColorTransparent (-5001) and dmColorUnchanged (-5002) are negative, so they cannot be real
    ''' colors. dmColorUnchanged has the same value as dmTristateMixed, so a variable holding -5002
    ''' cannot show which of the two was meant.
    ''' </summary>
    Public Const dmColorTransparent = -5001
    ' ₪ Added on 9/24/08
    Public Const dmColorUnchanged = -5002

#Region "Hot Key root keys"


    ''' <summary>
    ''' Each root-key string begins with a space before "Win.", so any comparison or split against
    ''' these has to keep that leading space; trimming the input first would stop it matching.
    ''' </summary>
    Public Const dmHKCRStr = " Win.HKEY_CLASSES_ROOT"
    Public Const dmHKCUStr = " Win.HKEY_CURRENT_USER"
    Public Const dmHKLMStr = " Win.HKEY_LOCAL_MACHINE"
    Public Const dmHKUSStr = " Win.HKEY_USERS"

#End Region

#Region "DM Language Constants translated in mText.vb"


    '$ Language constants
    Public Const dm_0 As String = "English"
    ''' <summary>
    ''' dm_0 to dm_6 are short fragments: a language name, two font names (dm_1 and dm_6), the OK
    ''' and Cancel captions, a full stop, and "the " with a trailing space for joining.
    ''' </summary>
    Public Const dm_1 As String = "Arial"
    Public Const dm_2 As String = "OK"
    Public Const dm_3 As String = "Cancel"
    Public Const dm_4 As String = "."
    Public Const dm_5 As String = "the "
    Public Const dm_6 As String = "Times New Roman"

    '$ Dialog Box Constants 1000-1999
    '       Global
    Public Const dm_1000 As String = "Your license to use "
    ''' <summary>
    ''' The license warning is built from pieces: dm_1000, the product name, dm_1001, a day count,
    ''' dm_1002, a web address and dm_1003. With a product X and 5 days it reads "Your license to
    ''' use X will expire in 5 days.  Please contact your network administrator or go to", followed
    ''' by the address and dm_1003.
    ''' </summary>
    Public Const dm_1001 As String = " will expire in "
    Public Const dm_1002 As String = " days.  Please contact your network administrator or go to "
    Public Const dm_1003 As String = " for information on purchasing or renewing your license."

    '       Products
    Public Const dm_1004 As String = "Help for "
    ''' <summary>
    ''' The help message is dm_1004, a component name, dm_1005, then dm_1006. The fragments carry
    ''' their own spaces at the joins, so nothing is inserted between them.
    ''' </summary>
    Public Const dm_1005 As String = " is not available.  You may install this component through the BelreVo "
    Public Const dm_1006 As String = " Setup.exe installation file."

    '       Percent/Growth
    Public Const dm_1010 As String = "PERCENT"
    ''' <summary>
    ''' dm_1010 to dm_1012 are capitalized keywords, and dm_1013 and dm_1014 are the Yes and No
    ''' words.
    ''' </summary>
    Public Const dm_1011 As String = "MARGIN"
    Public Const dm_1012 As String = "GROWTH"
    Public Const dm_1013 As String = "Yes"
    Public Const dm_1014 As String = "No"

    ''' <summary>
    ''' dm_1015 and dm_1016 use underscores instead of spaces and differ only by the leading
    ''' underscore.
    ''' </summary>
    Public Const dm_1015 As String = "_and_"
    Public Const dm_1016 As String = "and_"

    '       Get Data Wizard
    Public Const dm_1020 As String = "The file you have requested does not exist.  Please select another file from which to retrieve data."
    Public Const dm_1021 As String = "You have selected an invalid file. Please select another file."

    '       About DM Products
    Public Const dm_1030 As String = "About "
    ''' <summary>
    ''' The About text is assembled from fragments with spaces at their edges. dm_1030 ends with a
    ''' space so a product name can follow, and dm_1032 and dm_1035 carry spaces on both sides so
    ''' they sit between two inserted names.
    ''' </summary>
    Public Const dm_1031 As String = " Product Descriptions"
    Public Const dm_1032 As String = " and the "
    Public Const dm_1033 As String = " logo and slogan are trademarks of "
    Public Const dm_1034 As String = ", Inc. All product contents ?"
    Public Const dm_1035 As String = " by "
    Public Const dm_1036 As String = ", Inc."

    '       Product Version Information
    Public Const dm_1037 As String = "Version: "
    ''' <summary>
    ''' dm_1037 to dm_1040 are labels ending in ": " so a value can be appended directly, as in
    ''' dm_1037 &amp; "2.0" giving "Version: 2.0".
    ''' </summary>
    Public Const dm_1038 As String = "Licensed to: "
    Public Const dm_1039 As String = "Next required update: "
    Public Const dm_1040 As String = "Product ID: "
    Public Const dm_1041 As String = "FastTrack provides the ability to manage a library of customizable spreadsheet formatting styles, automatically color-code cell inputs as they are typed, and assign customizable shortcut keys to a wide variety of FastTrack macros or frequently used Excel commands.  FastTrack for Excel is available on a standalone basis or together with the Knowledge Base."
    Public Const dm_1042 As String = "BelreVo's team of investment bankers, technologists, and academics have created sophisticated analytical tools that apply leading-edge technology to the process of building transaction models and valuation analyses. Our Microsoft Excel-based Financial Modeling System guides users through a step-by-step process for spreadsheet auto-creation, avoiding complex functionality until necessary.  With the help of a wizard and graphical representations of a model and its individual components, the Financial Modeling System enables the addition of custom styles, line items, and other basic model components on an as-needed basis.  This patent-pending method of creating financial analyses reduces the amount of time spent on a complex model dramatically.  The Financial Modeling System allows users to operate freely in the native Excel environment, preserving full flexibility and functionality."
    Public Const dm_1043 As String = "BelreVo offers a comprehensive solution for PowerPoint presentations that ensures data and formatting consistency while reducing document processing time. BelreVo also provides a seamless link between Microsoft PowerPoint and Excel to allow for instant updates from source data."
    Public Const dm_1044 As String = "The Knowledge Base is a world-class corporate finance training application and continuing learning resource.  Co-authored by Wharton professor Daniel Marsh and BelreVo's team of former investment bankers, the Knowledge Base uniquely bridges the gap between academic textbooks and real-world, hands-on experience.  Features include over 800 pages of highly specialized content, an interactive training approach (users can watch clips of a spreadsheet being built while they build their own analyses directly alongside in Excel) with quizzes and scoring reports, and a robust glossary.  Classroom training is also available from BelreVo's experienced team of instructors."

    '       Admin Password
    Public Const dm_1050 As String = "Password:"
    ''' <summary>
    ''' Each single-letter constant follows the label it goes with and equals that label's first
    ''' letter: "Password:" and "P", "Administrator" and "A", "User" and "U", and later "New
    ''' password:" and "N", "Confirm password:" and "C".
    ''' </summary>
    Public Const dm_1051 As String = "P"
    Public Const dm_1052 As String = "Permission level"

    '       User permission levels
    Public Const dm_1053 As String = "Administrator"
    Public Const dm_1054 As String = "A"
    Public Const dm_1055 As String = "Administrator permission level allows full privileges in the editing of application data"
    Public Const dm_1056 As String = "User"
    Public Const dm_1057 As String = "U"
    Public Const dm_1058 As String = "User permission level allows full privileges in the editing of application data created by the user"

    '       Pseudonyms of various users
    Public Const dm_1059 As String = " (Master)"
    ''' <summary>
    ''' These suffixes begin with a space and an opening parenthesis so they can be appended
    ''' straight after a user name: a name X followed by dm_1060 gives "X (Administrator)".
    ''' </summary>
    Public Const dm_1060 As String = " (Administrator)"
    Public Const dm_1061 As String = " (User)"

    '       Change Password
    Public Const dm_1070 As String = "New password:"
    Public Const dm_1071 As String = "N"
    Public Const dm_1072 As String = "Confirm password:"
    Public Const dm_1073 As String = "C"
    Public Const dm_1074 As String = "Please enter a new password in the text box labeled 'New Password'."
    Public Const dm_1075 As String = "Please confirm the new password in the text box labeled 'Confirm Password'."
    Public Const dm_1076 As String = "The new password you have entered does not match your password confirmation.  Please try again."

    '   Boot messages
    Public Const dm_1080 As String = "Your license to use "
    ''' <summary>
    ''' The expiry message follows the same pattern as the warning: dm_1080, the product name,
    ''' dm_1081, then dm_1082, an address and dm_1083. dm_1080 and dm_1083 carry the same text as
    ''' dm_1000 and dm_1003 but are separate literals.
    ''' </summary>
    Public Const dm_1081 As String = " has expired."
    Public Const dm_1082 As String = "Please contact your network administrator or go to "
    Public Const dm_1083 As String = " for information on purchasing or renewing your license."


    '$ Error Messages 2000-2999 (Most of these can be found in XLLIBB_VB)
    Public Const dm_2000 As String = "You have selected an invalid range address.  Please try again."
    ''' <summary>
    ''' dm_2001 and dm_2002 wrap a worksheet name in single quotes: dm_2001 &amp; "Inputs" &amp;
    ''' dm_2002 gives "You must select regions from the 'Inputs' worksheet."
    ''' </summary>
    Public Const dm_2001 As String = "You must select regions from the '"
    Public Const dm_2002 As String = "' worksheet."
    Public Const dm_2003 As String = "You must select a range in the file you are working in."
    ''' <summary>
    ''' dm_2004 and dm_2005 end with "for " so a field description can follow; with dm_3166 the
    ''' result is "You must enter a valid number for the row height you wish to add".
    ''' </summary>
    Public Const dm_2004 As String = "You must enter a valid number for "
    Public Const dm_2005 As String = "You must enter a positive number for "
    ''' <summary>
    ''' The limit messages have three parts: dm_2006, the field name, dm_2007, then the number,
    ''' giving "The maximum for Rows is 10". dm_2008 pairs with dm_2007 the same way for minimums.
    ''' None ends with a full stop, so any closing punctuation has to come from the caller.
    ''' </summary>
    Public Const dm_2006 As String = "The maximum for "
    Public Const dm_2007 As String = " is "
    Public Const dm_2008 As String = "The minimum for "

    '$ User Input Constants 3000-3999
    '$       FastTrack Style Dialog Boxes
    Public Const dm_2010 As String = "Click on the ref edit box below and use your mouse to capture the style of your choosing:"
    ''' <summary>
    ''' dm_2012 is the first letter of dm_2011, the same label-and-letter pairing used by the
    ''' password constants.
    ''' </summary>
    Public Const dm_2011 As String = "New Sheet"
    Public Const dm_2012 As String = "N"
    Public Const dm_2013 As String = "You must use your mouse to select a valid cell."

    '   New FT Design
    Public Const dm_3000 As String = "General Number Format"
    ''' <summary>
    ''' Captions for the style groups; dm_3013 and dm_3014 differ only in the trailing digit.
    ''' </summary>
    Public Const dm_3001 As String = "Currency Number Format"
    Public Const dm_3002 As String = "Percent Number Format"
    Public Const dm_3003 As String = "Multiple Number Format"
    Public Const dm_3004 As String = "Date/Time Number Format"
    Public Const dm_3005 As String = "Binary Number Format"
    Public Const dm_3006 As String = "Fonts"
    Public Const dm_3007 As String = "Underline"
    Public Const dm_3008 As String = "Horizontal Alignment"
    Public Const dm_3009 As String = "Vertical Alignment"
    Public Const dm_3010 As String = "Cell Color"
    Public Const dm_3011 As String = "Borders"
    Public Const dm_3012 As String = "Headers/Highlights"
    ' ₪ Changed on 1/2/08
    Public Const dm_3013 As String = "Favorites 1"
    Public Const dm_3014 As String = "Favorites 2"

    '$ Feature-specific message constants
    Public Const dm_3020 As String = "The connection to the DM Manager from FastTrack was lost.  Please restart Excel and contact technical support if problems persist."
    Public Const dm_3021 As String = "Your personal user preferences file is damaged or could not be found.  User preferences will be set to BelreVo defaults."
    ''' <summary>
    ''' dm_3022 and dm_3023 wrap an application name, and dm_3024 and dm_3025 wrap a file name in
    ''' parentheses. dm_5001/dm_5002 and dm_5010/dm_5011 repeat the text of dm_3022/dm_3023 as
    ''' separate literals.
    ''' </summary>
    Public Const dm_3022 As String = "There has been an error in loading the Hot Key system for "
    Public Const dm_3023 As String = ".  Please contact BelreVo Support."
    Public Const dm_3024 As String = "The samples file ("
    Public Const dm_3025 As String = ") could not be found.  Please contact BelreVo Support."
    ''' <summary>
    ''' dm_3030 ends with a space so a number or name can follow; dm_3164 holds the same word
    ''' without the space.
    ''' </summary>
    Public Const dm_3030 As String = "Paintbrush "
    Public Const dm_3040 As String = "Please select only one column."
    Public Const dm_3041 As String = "You have selected an empty range.  Please try again."
    Public Const dm_3042 As String = "Please select a column with a guide row either above or below for reference (e.g. dates across the top)."
    Public Const dm_3043 As String = "Please select only one row."
    Public Const dm_3044 As String = "Please select a row with a label to either the left or right for reference (e.g. line item captions down the side)."
    Public Const dm_3050 As String = "The cell you have selected has no contents."
    Public Const dm_3061 As String = "User preferences have been successfully imported from "
    ''' <summary>
    ''' dm_3070 opens a single quote and dm_3072 closes one, with dm_3071 between them; the caller
    ''' supplies whatever goes between each fragment.
    ''' </summary>
    Public Const dm_3070 As String = "Style captured from '"
    Public Const dm_3071 As String = ": cell "
    Public Const dm_3072 As String = "' on "

    '       Sheet View Hide & Unhide
    Public Const dm_3080 As String = "Excel's default setting for hiding rows and columns has a major weakness: "
    ''' <summary>
    ''' dm_3080 to dm_3088 form one explanation. dm_3083, a command name, dm_3084, a second name and
    ''' dm_3085 give "Try 'A' or 'B' to get started.", and dm_3086 and dm_3087 wrap a third name the
    ''' same way. dm_3082 ends with two spaces so the next sentence can follow directly.
    ''' </summary>
    Public Const dm_3081 As String = "it makes the hidden selection very difficult to locate."
    Public Const dm_3082 As String = "This revamped menu uses 'grouping' commands to leave a nice record of hidden items.  "
    Public Const dm_3083 As String = "Try '"
    Public Const dm_3084 As String = "' or '"
    Public Const dm_3085 As String = "' to get started."
    Public Const dm_3086 As String = "If you've been hiding rows and columns the old way, try '"
    Public Const dm_3087 As String = "' to fix this problem."
    Public Const dm_3088 As String = "Hiding and Unhiding"

    '       Tutorial Menu
    Public Const dm_3089 As String = "This menu opens files that accompany the Knowledge Base training program."
    Public Const dm_3090 As String = "The files are categorized based on the chapters in the training program."
    ''' <summary>
    ''' dm_3091 ends with an opening quote and dm_3092 begins with the closing one, so a macro name
    ''' goes between them.
    ''' </summary>
    Public Const dm_3091 As String = "You can shrink the size of the Excel screen so that Excel can be positioned alongside the tutorial using the '"
    Public Const dm_3092 As String = "' macro."
    Public Const dm_3093 As String = "Try it to more easily work alongside the tutorial."
    Public Const dm_3094 As String = "DM Tutorial Menu"
    ''' <summary>
    ''' dm_3095 and dm_3096 put a lesson file name in parentheses, in the same form as dm_3024 and
    ''' dm_3025.
    ''' </summary>
    Public Const dm_3095 As String = "The requested lesson file ("
    Public Const dm_3096 As String = ") could not be found.  Please contact BelreVo Support."

    '       FT Guided Setup
    Public Const dm_3100 As String = "You must enter a name for this style."
    ''' <summary>
    ''' dm_3101 and dm_3102 put a category name in single quotes; dm_3152 and dm_3153 use the same
    ''' closing text in the delete case.
    ''' </summary>
    Public Const dm_3101 As String = "You may not change the category of this style.  You must have at least one style in the '"
    Public Const dm_3102 As String = "' category."
    Public Const dm_3103 As String = "Style properties cannot be retrieved because no style has been captured."
    Public Const dm_3104 As String = "The number format you entered is not valid.  Please enter a new one."
    Public Const dm_3105 As String = "You must enter a new name for this style."
    Public Const dm_3106 As String = "The style name you have chosen already exists.  Please choose another name."
    Public Const dm_3107 As String = "Style names may not contain the word 'paintbrush'.  Please choose another name."

    '       Sheet View Group Toggle buttons and Smart Copy form
    Public Const dm_3110 As String = "You must enter a numeric value to be skipped in the Smart Copy Fill Settings frame."

    '       Go To Precedents
    Public Const dm_3120 As String = "The range you have selected has no precedents."

    '       Import/Export User Preferences
    Public Const dm_3130 As String = "You are about to overwrite current user preferences with the information contained in "
    ''' <summary>
    ''' dm_3130 and dm_3131 put a file name between them, and dm_3131 starts with a full stop so the
    ''' sentence closes right after the name. dm_5061 and dm_5062 use the same form for hot key
    ''' files.
    ''' </summary>
    Public Const dm_3131 As String = ".  Are you sure you want to proceed?"
    Public Const dm_3132 As String = "User preferences have been successfully exported to the file "
    Public Const dm_3133 As String = "You are about to overwrite current user preferences and restore BelreVo's default preferences.  Are you sure you want to proceed?"
    Public Const dm_3134 As String = "User preferences have been successfully restored to their original BelreVo settings."

    '       Smart Copy Right Fill
    Public Const dm_3135 As String = "You must enter a numeric value to be skipped in the Smart Copy Right Fill Settings frame."

    '       Smart Copy Down Fill
    Public Const dm_3136 As String = "You must enter a numeric value to be skipped in the Smart Copy Down Fill Settings frame."

    '       Add DM Menu Form
    Public Const dm_3137 As String = "Please enter a company name."
    Public Const dm_3138 As String = "Please enter a menu title."
    Public Const dm_3139 As String = "The name you have chosen corresponds to an existing macro.  Please select another name."

    '       Settings Dialog Box (SmartCycles)
    Public Const dm_3140 As String = "Please select the SmartCycle to which you wish to add a new style."
    ''' <summary>
    ''' The SmartCycle messages open a quote for the cycle name, and dm_3142 closes it: dm_3141
    ''' &amp; "Cycle A" &amp; dm_3142 gives "Please select a style to add to the 'Cycle A'."
    ''' </summary>
    Public Const dm_3141 As String = "Please select a style to add to the '"
    Public Const dm_3142 As String = "'."
    Public Const dm_3143 As String = "Paintbrush styles cannot be added to SmartCycles.  You must rename this style in order to add it to a SmartCycle."
    ''' <summary>
    ''' The count ten is written into this text and into dm_3158 rather than taken from a constant,
    ''' so the wording has to be edited by hand if the count changes.
    ''' </summary>
    Public Const dm_3144 As String = "You may only add up to ten styles to a SmartCycle."
    Public Const dm_3145 As String = "The style you have selected has already been added to '"
    Public Const dm_3146 As String = "Please select the SmartCycle from which you wish to remove the selected style."
    Public Const dm_3147 As String = "Please select a style to remove from '"
    Public Const dm_3148 As String = "Please select the SmartCycle for which you wish to move a style."
    Public Const dm_3149 As String = "Please select a style from '"

    '       Edit Styles
    Public Const dm_3150 As String = "Please select a style to edit."
    Public Const dm_3151 As String = "Please select a style to delete."
    Public Const dm_3152 As String = "You may not delete the selected style.  You must have at least one style in the '"
    Public Const dm_3153 As String = "' category."
    Public Const dm_3154 As String = "The '"
    ''' <summary>
    ''' dm_3154 and dm_3155 surround a style name: with "Bold" the message begins "The 'Bold' style
    ''' is in use by at least one SmartCycle".
    ''' </summary>
    Public Const dm_3155 As String = "' style is in use by at least one SmartCycle, and deleting it will cause it to be removed from all SmartCycles which may be using it.  Are you sure you would like to proceed?"

    '       Rename SmartCycle
    Public Const dm_3156 As String = "Type the new name for the SmartCycle in the text box below:"

    '       Smart Cycles
    Public Const dm_3157 As String = "Please select a SmartCycle to which to add a new setting."
    Public Const dm_3158 As String = "You may only add up to ten settings to a SmartCycle."
    Public Const dm_3159 As String = "The color you have selected has already been added to '"
    Public Const dm_3160 As String = "Please select a SmartCycle from which to remove a setting."
    Public Const dm_3161 As String = "Please select a setting to remove from '"
    Public Const dm_3162 As String = "Please select a SmartCycle for which to move a setting."
    Public Const dm_3163 As String = "Please select a setting from '"

    '       Navigators ala Tab Sheets
    Public Const dm_3164 As String = "Paintbrush"
    ''' <summary>
    ''' These three start in lower case and have no closing punctuation because they complete
    ''' phrases rather than form whole messages.
    ''' </summary>
    Public Const dm_3165 As String = "the indent level you wish to add"
    Public Const dm_3166 As String = "the row height you wish to add"
    Public Const dm_3167 As String = "the column width you wish to add"

    '$ Keys Messages 5000-5999
    Public Const dm_5000 As String = "The file defining available keys is damaged or could not be found.  Available keys will be set to BelreVo defaults."
    Public Const dm_5001 As String = "There has been an error in loading the Hot Key system for "
    Public Const dm_5002 As String = ".  Please contact BelreVo Support."
    Public Const dm_5003 As String = "Powered by BelreVo Technology"
    Public Const dm_5004 As String = "Requires Microsoft Excel 97 or higher."
    Public Const dm_5005 As String = "Copyright 2008 by BelreVo, Inc."
    Public Const dm_5006 As String = "Key Combination"
    Public Const dm_5007 As String = "Excel Key"
    Public Const dm_5008 As String = "Unavailable"
    Public Const dm_5009 As String = "The file containing macro definitions is damaged or could not be found.  Macro definitions will be set to BelreVo defaults."
    Public Const dm_5010 As String = "There has been an error in loading the Hot Key system for "
    Public Const dm_5011 As String = ".  Please contact BelreVo Support."
    Public Const dm_5012 As String = "Printed:  "
    Public Const dm_5013 As String = "Available Keys"
    Public Const dm_5014 As String = "Tools"
    ''' <summary>
    ''' dm_5015 labels the 1 to 5 priority scale used by the single-digit strings in the default hot
    ''' key entries.
    ''' </summary>
    Public Const dm_5015 As String = "1=low; 5=high"
    Public Const dm_5016 As String = "Name"
    Public Const dm_5017 As String = "Default Key"
    Public Const dm_5018 As String = "Category"
    Public Const dm_5019 As String = "Priority"
    Public Const dm_5020 As String = "Comments"
    Public Const dm_5021 As String = "Your personal Hot Key settings file is damaged or could not be found.  Hot Key settings will be set to BelreVo defaults."
    Public Const dm_5022 As String = "You have selected an invalid or improperly formatted Hot Key settings file.  Please select another file."
    Public Const dm_5023 As String = "Hot Key settings have been successfully imported from "
    Public Const dm_5024 As String = "Command Name"
    Public Const dm_5025 As String = "Key Stroke"
    Public Const dm_5026 As String = "Application"
    Public Const dm_5027 As String = "How To Try It"
    Public Const dm_5028 As String = "Click here to try it"

    '       Hiding and unhiding, formatting, etc.
    Public Const dm_5030 As String = "Reformatting cell colors throughout an entire spreadsheet may take a while for large spreadsheets... but it is very helpful.  Do you wish to proceed?"

    '       Macro Listing Strings (where Macro refers to DM-enabled macros)
    Public Const dm_5040 As String = "Free non-Excel keys"
    ''' <summary>
    ''' The four key-list choices differ only in the words Free, All and non-Excel, so they can be
    ''' told apart only by their full text.
    ''' </summary>
    Public Const dm_5041 As String = "All non-Excel keys"
    Public Const dm_5042 As String = "Free keys"
    Public Const dm_5043 As String = "All keys"
    Public Const dm_5044 As String = "You must select a macro to add."
    Public Const dm_5045 As String = "You must select a key to assign to the macro being added."
    Public Const dm_5046 As String = "'"
    ''' <summary>
    ''' dm_5046 to dm_5048 build the duplicate-key message: dm_5046, the key, dm_5047, the macro and
    ''' dm_5048 give "'Ctrl Q' has already been assigned to 'Macro A'.  Please select a new
    ''' combination."
    ''' </summary>
    Public Const dm_5047 As String = "' has already been assigned to '"
    Public Const dm_5048 As String = "'.  Please select a new combination."
    ''' <summary>
    ''' dm_5049, a macro name and dm_5050 ask about a macro that is already bound. dm_5051, a key,
    ''' dm_5052, a macro and dm_5053 form "Do you want to set 'Ctrl Q' as the Hot Key for 'Macro
    ''' A'?"
    ''' </summary>
    Public Const dm_5049 As String = "The macro '"
    Public Const dm_5050 As String = "' has already been assigned to at least one Hot Key.  Are you sure you wish to assign it to another Hot Key?"
    Public Const dm_5051 As String = "Do you want to set '"
    Public Const dm_5052 As String = "' as the Hot Key for '"
    Public Const dm_5053 As String = "'?"

    '       Import/Export DM Hotkey files
    Public Const dm_5060 As String = "Hot Key File Import"
    ''' <summary>
    ''' dm_5060 and dm_5064 are short titles, while dm_5061/dm_5062 and dm_5065 wrap a file name.
    ''' </summary>
    Public Const dm_5061 As String = "You are about to overwrite current Hot Keys with the information contained in "
    Public Const dm_5062 As String = ".  Are you sure you want to proceed?"
    Public Const dm_5063 As String = "There are no Hot Keys to export."
    Public Const dm_5064 As String = "Hot Key File Export"
    Public Const dm_5065 As String = "Hot Keys have been successfully exported to the file "

    '       Restore default Hot Keys
    Public Const dm_5066 As String = "Are you sure you want to clear all Hot Keys?"
    Public Const dm_5067 As String = "Are you sure you want to restore default Hot Keys?"

    '       Change Available Key
    Public Const dm_5070 As String = "The key you have chosen to make unavailable ('"
    ''' <summary>
    ''' dm_5070 to dm_5073 take three inserted values, in the order key, macro, macro. dm_5070 opens
    ''' a parenthesis and a quote that dm_5071 closes.
    ''' </summary>
    Public Const dm_5071 As String = "') is the default key for the macro '"
    Public Const dm_5072 As String = "'.  Making this key unavailable will remove the default key from '"
    Public Const dm_5073 As String = "'.  Are you sure you want to proceed?"

    '       bug 137 restore Hot Keys to default
    Public Const dm_5074 As String = "Are you sure you want to restore default keys?"
    ''' <summary>
    ''' dm_5075 is a complete question, and dm_5076 is a dialog title.
    ''' </summary>
    Public Const dm_5075 As String = "Please note that macros removed during restoration of default macros will have their Hot Key assignments (if any) deleted.  Are you sure you want to restore default macros?"
    Public Const dm_5076 As String = "Select User Data Path"

    '       Edit Macro
    Public Const dm_5080 As String = "Please enter a name for the macro you wish to edit."
    Public Const dm_5081 As String = "Please enter a category for the macro you wish to edit."
    Public Const dm_5082 As String = "The macro name you have chosen already exists.  Please enter another macro name."


    '       BelreVo Default Hot Keys Start at 30000
    Public Const dm_30000 As String = "File New"
    ''' <summary>
    ''' Alternative keystrokes are separated by " / ", and some are wrapped in parentheses. Nothing
    ''' in this module parses these strings, so they are kept exactly as written.
    ''' </summary>
    Public Const dm_30001 As String = "( Ctrl n ) / Alt fn"
    Public Const dm_30002 As String = "Files"
    ''' <summary>
    ''' Priorities are stored as text digits on the 1 to 5 scale that dm_5015 labels, not as
    ''' numbers; sorting or comparing them numerically requires converting them first.
    ''' </summary>
    Public Const dm_30003 As String = "5"
    ''' <summary>
    ''' The +4 slots in this list all hold this same text.
    ''' </summary>
    Public Const dm_30004 As String = "Just do it"

    Public Const dm_30010 As String = "File Open"
    Public Const dm_30011 As String = "( Ctrl o ) / Alt fo / Ctrl F12"
    Public Const dm_30012 As String = "Files"
    Public Const dm_30013 As String = "5"
    Public Const dm_30014 As String = "Just do it"

    Public Const dm_30020 As String = "File Close"
    Public Const dm_30021 As String = "Alt fc"
    Public Const dm_30022 As String = "Files"
    Public Const dm_30023 As String = "5"
    Public Const dm_30024 As String = "Just do it"

    Public Const dm_30030 As String = "File Save"
    Public Const dm_30031 As String = "( Ctrl s ) / Alt fs"
    Public Const dm_30032 As String = "Files"
    Public Const dm_30033 As String = "5"
    Public Const dm_30034 As String = "Just do it"

    Public Const dm_30040 As String = "File Save As"
    Public Const dm_30041 As String = "F12 / Alt fa"
    Public Const dm_30042 As String = "Files"
    Public Const dm_30043 As String = "5"
    Public Const dm_30044 As String = "Just do it"

    Public Const dm_30050 As String = "File Print"
    Public Const dm_30051 As String = "( Ctrl p ) / Alt fp"
    Public Const dm_30052 As String = "Printing"
    Public Const dm_30053 As String = "5"
    Public Const dm_30054 As String = "Just do it"

    Public Const dm_30060 As String = "File Set Print Area"
    Public Const dm_30061 As String = "Alt fts"
    Public Const dm_30062 As String = "Printing"
    Public Const dm_30063 As String = "5"
    Public Const dm_30064 As String = "Just do it"

    Public Const dm_30070 As String = "Insert Page Break"
    Public Const dm_30071 As String = "Alt ib"
    Public Const dm_30072 As String = "Printing"
    Public Const dm_30073 As String = "5"
    Public Const dm_30074 As String = "Just do it"

    Public Const dm_30080 As String = "File Clear Print Area"
    Public Const dm_30081 As String = "Alt ftc"
    Public Const dm_30082 As String = "Printing"
    Public Const dm_30083 As String = "5"
    Public Const dm_30084 As String = "Just do it"

    Public Const dm_30090 As String = "File Page Setup"
    Public Const dm_30091 As String = "Alt fu"
    Public Const dm_30092 As String = "Printing"
    Public Const dm_30093 As String = "5"
    Public Const dm_30094 As String = "Just do it"

    Public Const dm_30100 As String = "File Print Preview"
    Public Const dm_30101 As String = "Alt fv"
    Public Const dm_30102 As String = "Printing"
    Public Const dm_30103 As String = "5"
    Public Const dm_30104 As String = "Just do it"
    ''' <summary>
    ''' Only some blocks use the +5 slot. dm_30104 has a tip at dm_30105, but the next block starts
    ''' at dm_30110 without one, so code that reads tips has to allow for that slot not existing.
    ''' </summary>
    Public Const dm_30105 As String = "Use Esc to exit print preview mode"

    Public Const dm_30110 As String = "Edit Undo"
    Public Const dm_30111 As String = "( Ctrl z ) / Alt eu"
    Public Const dm_30112 As String = "Commands"
    Public Const dm_30113 As String = "5"
    Public Const dm_30114 As String = "Just do it"

    Public Const dm_30120 As String = "Edit Redo (Reverse Undo)"
    Public Const dm_30121 As String = "( Ctrl y ) / Alt er"
    Public Const dm_30122 As String = "Commands"
    Public Const dm_30123 As String = "5"
    Public Const dm_30124 As String = "Just do it"

    Public Const dm_30130 As String = "Repeat Last Command"
    ''' <summary>
    ''' F4 appears in both dm_30131 and dm_30151; the tips at dm_30135 and dm_30155 are what
    ''' separate the two uses, outside and inside the Formula Bar.
    ''' </summary>
    Public Const dm_30131 As String = "F4 / ( Ctrl y ) / Alt Enter"
    Public Const dm_30132 As String = "Commands"
    Public Const dm_30133 As String = "5"
    Public Const dm_30134 As String = "Just do it"
    Public Const dm_30135 As String = "Use F4 while outside Formula Bar"

    Public Const dm_30140 As String = "Enter/Exit Cell Formula Bar"
    Public Const dm_30141 As String = "F2"
    Public Const dm_30142 As String = "Formulas"
    Public Const dm_30143 As String = "5"
    Public Const dm_30144 As String = "Just do it"
    Public Const dm_30145 As String = "You can use Esc to exit Formula Bar as well"

    Public Const dm_30150 As String = "Absolute/Relative Reference"
    Public Const dm_30151 As String = "F4"
    Public Const dm_30152 As String = "Formulas"
    Public Const dm_30153 As String = "5"
    Public Const dm_30154 As String = "Just do it"
    Public Const dm_30155 As String = "Use F4 while in Formula Bar"

    Public Const dm_30160 As String = "Sum Formula"
    Public Const dm_30161 As String = "Alt ="
    Public Const dm_30162 As String = "Formulas"
    Public Const dm_30163 As String = "5"
    Public Const dm_30164 As String = "Just do it"

    Public Const dm_30170 As String = "Insert Function (Function Wizard)"
    Public Const dm_30171 As String = "Shift F3"
    Public Const dm_30172 As String = "Formulas"
    Public Const dm_30173 As String = "5"
    Public Const dm_30174 As String = "Just do it"

    Public Const dm_30180 As String = "Insert Defined Name in Formula"
    Public Const dm_30181 As String = "F3"
    Public Const dm_30182 As String = "Formulas"
    Public Const dm_30183 As String = "2"
    Public Const dm_30184 As String = "Just do it"

    Public Const dm_30190 As String = "Insert Function Arguments"
    Public Const dm_30191 As String = "Ctrl Shift A"
    Public Const dm_30192 As String = "Formulas"
    Public Const dm_30193 As String = "1"
    Public Const dm_30194 As String = "Just do it"

    Public Const dm_30200 As String = "New Line in Cell Entry"
    Public Const dm_30201 As String = "Alt Enter"
    Public Const dm_30202 As String = "Formulas"
    Public Const dm_30203 As String = "3"
    Public Const dm_30204 As String = "Just do it"
    Public Const dm_30205 As String = "Use while in Formula Bar"

    Public Const dm_30210 As String = "Delete Remainder of Entry"
    Public Const dm_30211 As String = "( Ctrl Delete )"
    Public Const dm_30212 As String = "Formulas"
    Public Const dm_30213 As String = "3"
    Public Const dm_30214 As String = "Just do it"
    Public Const dm_30215 As String = "Use while in Formula Bar"

    Public Const dm_30220 As String = "Finish Entry"
    ''' <summary>
    ''' The keystroke text "Enter" is shared with dm_30701, and "Tab" and "Shift Tab" here are
    ''' shared with dm_30721 and dm_30731, so a keystroke string alone does not identify a single
    ''' command.
    ''' </summary>
    Public Const dm_30221 As String = "Enter"
    Public Const dm_30222 As String = "Formulas"
    Public Const dm_30223 As String = "5"
    Public Const dm_30224 As String = "Just do it"
    Public Const dm_30225 As String = "Moves selection depending on Excel user preferences (Shift Enter moves selection in opposite direction"

    Public Const dm_30230 As String = "Finish Entry and Move Right"
    Public Const dm_30231 As String = "Tab"
    Public Const dm_30232 As String = "Formulas"
    Public Const dm_30233 As String = "5"
    Public Const dm_30234 As String = "Just do it"

    Public Const dm_30240 As String = "Finish Entry and Move Left"
    Public Const dm_30241 As String = "Shift Tab"
    Public Const dm_30242 As String = "Formulas"
    Public Const dm_30243 As String = "5"
    Public Const dm_30244 As String = "Just do it"

    Public Const dm_30250 As String = "Fill Selection With Entry"
    Public Const dm_30251 As String = "Ctrl Enter"
    Public Const dm_30252 As String = "Formulas"
    Public Const dm_30253 As String = "3"
    Public Const dm_30254 As String = "Just do it"

    Public Const dm_30260 As String = "Calculate Formulas"
    Public Const dm_30261 As String = "F9"
    Public Const dm_30262 As String = "Formulas"
    Public Const dm_30263 As String = "4"
    Public Const dm_30264 As String = "Just do it"

    Public Const dm_30270 As String = "Move Up"
    Public Const dm_30271 As String = "Up Arrow"
    ''' <summary>
    ''' Categories are repeated as plain text in each block rather than shared through a constant,
    ''' so a category renamed in one block no longer equals the same category in the others.
    ''' </summary>
    Public Const dm_30272 As String = "Navigation"
    Public Const dm_30273 As String = "5"
    Public Const dm_30274 As String = "Just do it"

    Public Const dm_30280 As String = "Move Down"
    Public Const dm_30281 As String = "Down Arrow"
    Public Const dm_30282 As String = "Navigation"
    Public Const dm_30283 As String = "5"
    Public Const dm_30284 As String = "Just do it"

    Public Const dm_30290 As String = "Move Left"
    Public Const dm_30291 As String = "Left Arrow"
    Public Const dm_30292 As String = "Navigation"
    Public Const dm_30293 As String = "5"
    Public Const dm_30294 As String = "Just do it"


    Public Const dm_30300 As String = "Move Right"
    Public Const dm_30301 As String = "Right Arrow"
    Public Const dm_30302 As String = "Navigation"
    Public Const dm_30303 As String = "5"
    Public Const dm_30304 As String = "Just do it"

    ''' <summary>
    ''' The Quick forms add Ctrl to the arrow keys of the four plain Move entries, and the Highlight
    ''' and Quick Highlight blocks add Shift and Ctrl Shift to the same keys. The eight navigation
    ''' entries and their eight selection twins follow one pattern.
    ''' </summary>
    Public Const dm_30310 As String = "Quick Move Up"
    Public Const dm_30311 As String = "Ctrl Up Arrow"
    Public Const dm_30312 As String = "Navigation"
    Public Const dm_30313 As String = "5"
    Public Const dm_30314 As String = "Just do it"

    Public Const dm_30320 As String = "Quick Move Down"
    Public Const dm_30321 As String = "Ctrl Down Arrow"
    Public Const dm_30322 As String = "Navigation"
    Public Const dm_30323 As String = "5"
    Public Const dm_30324 As String = "Just do it"

    Public Const dm_30330 As String = "Quick Move Left"
    Public Const dm_30331 As String = "Ctrl Left Arrow"
    Public Const dm_30332 As String = "Navigation"
    Public Const dm_30333 As String = "5"
    Public Const dm_30334 As String = "Just do it"

    Public Const dm_30340 As String = "Quick Move Right"
    Public Const dm_30341 As String = "Ctrl Right Arrow"
    Public Const dm_30342 As String = "Navigation"
    Public Const dm_30343 As String = "5"
    Public Const dm_30344 As String = "Just do it"

    Public Const dm_30350 As String = "Move To Column A"
    Public Const dm_30351 As String = "Home"
    Public Const dm_30352 As String = "Navigation"
    Public Const dm_30353 As String = "3"
    Public Const dm_30354 As String = "Just do it"

    Public Const dm_30360 As String = "Move To Last Used Column"
    Public Const dm_30361 As String = "End, Enter"
    Public Const dm_30362 As String = "Navigation"
    Public Const dm_30363 As String = "3"
    Public Const dm_30364 As String = "Just do it"

    Public Const dm_30370 As String = "Move To Cell A1"
    Public Const dm_30371 As String = "( Ctrl Home )"
    Public Const dm_30372 As String = "Navigation"
    Public Const dm_30373 As String = "3"
    Public Const dm_30374 As String = "Just do it"

    Public Const dm_30380 As String = "Move To Bottom Right Cell"
    Public Const dm_30381 As String = "( Ctrl End )"
    Public Const dm_30382 As String = "Navigation"
    Public Const dm_30383 As String = "3"
    Public Const dm_30384 As String = "Just do it"

    Public Const dm_30390 As String = "Page Up"
    Public Const dm_30391 As String = "Page Up"
    Public Const dm_30392 As String = "Navigation"
    Public Const dm_30393 As String = "5"
    Public Const dm_30394 As String = "Just do it"

    Public Const dm_30400 As String = "Page Down"
    Public Const dm_30401 As String = "Page Down"
    Public Const dm_30402 As String = "Navigation"
    Public Const dm_30403 As String = "5"
    Public Const dm_30404 As String = "Just do it"

    Public Const dm_30410 As String = "Page Left"
    Public Const dm_30411 As String = "Alt Page Up"
    Public Const dm_30412 As String = "Navigation"
    Public Const dm_30413 As String = "3"
    Public Const dm_30414 As String = "Just do it"

    Public Const dm_30420 As String = "Page Right"
    Public Const dm_30421 As String = "Alt Page Down"
    Public Const dm_30422 As String = "Navigation"
    Public Const dm_30423 As String = "3"
    Public Const dm_30424 As String = "Just do it"

    Public Const dm_30430 As String = "Next Worksheet"
    Public Const dm_30431 As String = "( Ctrl Page Down )"
    Public Const dm_30432 As String = "Navigation"
    Public Const dm_30433 As String = "5"
    Public Const dm_30434 As String = "Just do it"

    Public Const dm_30440 As String = "Previous Worksheet"
    Public Const dm_30441 As String = "( Ctrl Page Up )"
    Public Const dm_30442 As String = "Navigation"
    Public Const dm_30443 As String = "5"
    Public Const dm_30444 As String = "Just do it"

    Public Const dm_30450 As String = "Next Workbook"
    Public Const dm_30451 As String = "Ctrl Tab / Ctrl F6"
    Public Const dm_30452 As String = "Navigation"
    Public Const dm_30453 As String = "5"
    Public Const dm_30454 As String = "Just do it"

    Public Const dm_30460 As String = "Previous Workbook"
    Public Const dm_30461 As String = "Ctrl Shift Tab / Ctrl Shift F6"
    Public Const dm_30462 As String = "Navigation"
    Public Const dm_30463 As String = "5"
    Public Const dm_30464 As String = "Just do it"

    Public Const dm_30470 As String = "Go To..."
    Public Const dm_30471 As String = "F5 / ( Ctrl g ) / Alt eg"
    Public Const dm_30472 As String = "Navigation"
    Public Const dm_30473 As String = "5"
    Public Const dm_30474 As String = "Just do it"

    Public Const dm_30480 As String = "Highlight Up"
    Public Const dm_30481 As String = "Shift Up Arrow"
    Public Const dm_30482 As String = "Selecting"
    Public Const dm_30483 As String = "5"
    Public Const dm_30484 As String = "Just do it"

    Public Const dm_30490 As String = "Highlight Down"
    Public Const dm_30491 As String = "Shift Down Arrow"
    Public Const dm_30492 As String = "Selecting"
    Public Const dm_30493 As String = "5"
    Public Const dm_30494 As String = "Just do it"

    Public Const dm_30500 As String = "Highlight Left"
    Public Const dm_30501 As String = "Shift Left Arrow"
    Public Const dm_30502 As String = "Selecting"
    Public Const dm_30503 As String = "5"
    Public Const dm_30504 As String = "Just do it"

    Public Const dm_30510 As String = "Highlight Right"
    Public Const dm_30511 As String = "Shift Right Arrow"
    Public Const dm_30512 As String = "Selecting"
    Public Const dm_30513 As String = "5"
    Public Const dm_30514 As String = "Just do it"

    Public Const dm_30520 As String = "Quick Highlight Up"
    Public Const dm_30521 As String = "Ctrl Shift Up Arrow"
    Public Const dm_30522 As String = "Selecting"
    Public Const dm_30523 As String = "5"
    Public Const dm_30524 As String = "Just do it"

    Public Const dm_30530 As String = "Quick Highlight Down"
    Public Const dm_30531 As String = "Ctrl Shift Down Arrow"
    Public Const dm_30532 As String = "Selecting"
    Public Const dm_30533 As String = "5"
    Public Const dm_30534 As String = "Just do it"

    Public Const dm_30540 As String = "Quick Highlight Left"
    Public Const dm_30541 As String = "Ctrl Shift Left Arrow"
    Public Const dm_30542 As String = "Selecting"
    Public Const dm_30543 As String = "5"
    Public Const dm_30544 As String = "Just do it"

    Public Const dm_30550 As String = "Quick Highlight Right"
    Public Const dm_30551 As String = "Ctrl Shift Right Arrow"
    Public Const dm_30552 As String = "Selecting"
    Public Const dm_30553 As String = "5"
    Public Const dm_30554 As String = "Just do it"

    Public Const dm_30560 As String = "Select To Column A"
    Public Const dm_30561 As String = "Shift Home"
    Public Const dm_30562 As String = "Selecting"
    Public Const dm_30563 As String = "1"
    Public Const dm_30564 As String = "Just do it"

    Public Const dm_30570 As String = "Select To Last Used Column"
    Public Const dm_30571 As String = "End, Shift Enter"
    Public Const dm_30572 As String = "Selecting"
    Public Const dm_30573 As String = "1"
    Public Const dm_30574 As String = "Just do it"

    Public Const dm_30580 As String = "Select To Cell A1"
    Public Const dm_30581 As String = "( Ctrl Shift Home )"
    Public Const dm_30582 As String = "Selecting"
    Public Const dm_30583 As String = "1"
    Public Const dm_30584 As String = "Just do it"

    Public Const dm_30590 As String = "Select To Bottom Right Cell"
    Public Const dm_30591 As String = "( Ctrl Shift End ) / ( End, Shift Home )"
    Public Const dm_30592 As String = "Selecting"
    Public Const dm_30593 As String = "1"
    Public Const dm_30594 As String = "Just do it"

    Public Const dm_30600 As String = "Extend Selection Page Up"
    Public Const dm_30601 As String = "Shift Page Up"
    Public Const dm_30602 As String = "Selecting"
    Public Const dm_30603 As String = "1"
    Public Const dm_30604 As String = "Just do it"

    Public Const dm_30610 As String = "Extend Selection Page Down"
    Public Const dm_30611 As String = "Shift Page Down"
    Public Const dm_30612 As String = "Selecting"
    Public Const dm_30613 As String = "1"
    Public Const dm_30614 As String = "Just do it"

    Public Const dm_30620 As String = "Extend Selection Page Left"
    Public Const dm_30621 As String = "Shift Alt Page Up"
    Public Const dm_30622 As String = "Selecting"
    Public Const dm_30623 As String = "1"
    Public Const dm_30624 As String = "Just do it"

    Public Const dm_30630 As String = "Extend Selection Page Right"
    Public Const dm_30631 As String = "Shift Alt Page Down"
    Public Const dm_30632 As String = "Selecting"
    Public Const dm_30633 As String = "1"
    Public Const dm_30634 As String = "Just do it"

    Public Const dm_30640 As String = "Select Row"
    Public Const dm_30641 As String = "Shift Spacebar"
    Public Const dm_30642 As String = "Selecting"
    Public Const dm_30643 As String = "5"
    Public Const dm_30644 As String = "Just do it"

    Public Const dm_30650 As String = "Select Column"
    Public Const dm_30651 As String = "Ctrl Spacebar"
    Public Const dm_30652 As String = "Selecting"
    Public Const dm_30653 As String = "5"
    Public Const dm_30654 As String = "Just do it"

    Public Const dm_30660 As String = "Select Region Around Active Cell"
    Public Const dm_30661 As String = "( Ctrl Shift * )"
    Public Const dm_30662 As String = "Selecting"
    Public Const dm_30663 As String = "1"
    Public Const dm_30664 As String = "Just do it"

    Public Const dm_30670 As String = "Select All (Entire Worksheet)"
    Public Const dm_30671 As String = "( Ctrl a ) / Ctrl Shift Spacebar"
    Public Const dm_30672 As String = "Selecting"
    Public Const dm_30673 As String = "3"
    Public Const dm_30674 As String = "Just do it"

    Public Const dm_30680 As String = "Set/Clear Selection Anchor"
    Public Const dm_30681 As String = "F8"
    Public Const dm_30682 As String = "Selecting"
    Public Const dm_30683 As String = "3"
    Public Const dm_30684 As String = "Just do it"

    Public Const dm_30690 As String = "Only Select Active Cell"
    Public Const dm_30691 As String = "Shift Backspace"
    Public Const dm_30692 As String = "Selecting"
    Public Const dm_30693 As String = "1"
    Public Const dm_30694 As String = "Just do it"

    Public Const dm_30700 As String = "Move Down Within Selection"
    Public Const dm_30701 As String = "Enter"
    Public Const dm_30702 As String = "Navigation"
    Public Const dm_30703 As String = "3"
    Public Const dm_30704 As String = "Just do it"

    Public Const dm_30710 As String = "Move Up Within Selection"
    Public Const dm_30711 As String = "Shift Enter"
    Public Const dm_30712 As String = "Navigation"
    Public Const dm_30713 As String = "3"
    Public Const dm_30714 As String = "Just do it"

    Public Const dm_30720 As String = "Move Left Within Selection"
    Public Const dm_30721 As String = "Tab"
    Public Const dm_30722 As String = "Navigation"
    Public Const dm_30723 As String = "3"
    Public Const dm_30724 As String = "Just do it"

    Public Const dm_30730 As String = "Move Right Within Selection"
    Public Const dm_30731 As String = "Shift Tab"
    Public Const dm_30732 As String = "Navigation"
    Public Const dm_30733 As String = "3"
    Public Const dm_30734 As String = "Just do it"

    Public Const dm_30740 As String = "Move Clockwise Within Selection"
    Public Const dm_30741 As String = "( Ctrl . )"
    Public Const dm_30742 As String = "Navigation"
    Public Const dm_30743 As String = "1"
    Public Const dm_30744 As String = "Just do it"

    Public Const dm_30750 As String = "Next Region Within Selection"
    Public Const dm_30751 As String = "Ctrl Alt Right Arrow"
    Public Const dm_30752 As String = "Navigation"
    Public Const dm_30753 As String = "1"
    Public Const dm_30754 As String = "Just do it"

    Public Const dm_30760 As String = "Previous Region Within Selection"
    Public Const dm_30761 As String = "Ctrl Alt Left Arrow"
    Public Const dm_30762 As String = "Navigation"
    Public Const dm_30763 As String = "1"
    Public Const dm_30764 As String = "Just do it"

    Public Const dm_30770 As String = "Delete Selection"
    Public Const dm_30771 As String = "Alt ed"
    Public Const dm_30772 As String = "Clear/Delete"
    Public Const dm_30773 As String = "5"
    Public Const dm_30774 As String = "Just do it"

    Public Const dm_30780 As String = "Clear Everything Within Selection"
    Public Const dm_30781 As String = "Alt eaa"
    Public Const dm_30782 As String = "Clear/Delete"
    Public Const dm_30783 As String = "5"
    Public Const dm_30784 As String = "Just do it"

    Public Const dm_30790 As String = "Cut"
    Public Const dm_30791 As String = "( Ctrl x ) / Alt et"
    ''' <summary>
    ''' "Cut/Copy/Move/Paste/Insert" and "Copy/Paste" (dm_30822) are different category strings, so
    ''' entries under them compare as two categories even though the words overlap.
    ''' </summary>
    Public Const dm_30792 As String = "Cut/Copy/Move/Paste/Insert"
    Public Const dm_30793 As String = "5"
    Public Const dm_30794 As String = "Just do it"

    Public Const dm_30800 As String = "Copy"
    Public Const dm_30801 As String = "( Ctrl c ) / Alt ec"
    Public Const dm_30802 As String = "Cut/Copy/Move/Paste/Insert"
    Public Const dm_30803 As String = "5"
    Public Const dm_30804 As String = "Just do it"

    Public Const dm_30810 As String = "Paste"
    Public Const dm_30811 As String = "( Ctrl v ) / Alt ep"
    Public Const dm_30812 As String = "Cut/Copy/Move/Paste/Insert"
    Public Const dm_30813 As String = "5"
    Public Const dm_30814 As String = "Just do it"

    Public Const dm_30820 As String = "Paste Special - Formulas"
    Public Const dm_30821 As String = "Alt esf Enter"
    Public Const dm_30822 As String = "Copy/Paste"
    Public Const dm_30823 As String = "5"
    Public Const dm_30824 As String = "Just do it"
    Public Const dm_30825 As String = "Copies formulas and nothing else"

    Public Const dm_30830 As String = "Paste Special - Formats"
    Public Const dm_30831 As String = "Alt est Enter"
    Public Const dm_30832 As String = "Copy/Paste"
    Public Const dm_30833 As String = "5"
    Public Const dm_30834 As String = "Just do it"
    Public Const dm_30835 As String = "Copies formats and nothing else"


    Public Const dm_30840 As String = "Paste Special - Values"
    Public Const dm_30841 As String = "Alt esv Enter"
    Public Const dm_30842 As String = "Copy/Paste"
    Public Const dm_30843 As String = "5"
    Public Const dm_30844 As String = "Just do it"
    Public Const dm_30845 As String = "Copies values and nothing else"

    Public Const dm_30850 As String = "Copy Right (Excel)"
    Public Const dm_30851 As String = "( Ctrl r )"
    Public Const dm_30852 As String = "Copy/Paste"
    Public Const dm_30853 As String = "5"
    Public Const dm_30854 As String = "Just do it"

    Public Const dm_30860 As String = "Copy Down (Excel)"
    Public Const dm_30861 As String = "( Ctrl d )"
    Public Const dm_30862 As String = "Copy/Paste"
    Public Const dm_30863 As String = "5"
    Public Const dm_30864 As String = "Just do it"

    Public Const dm_30870 As String = "Copy Value From Cell Above"
    ''' <summary>
    ''' The doubled quote is how Visual Basic writes one quotation mark inside a string, so this
    ''' displays as ( Ctrl Shift " ).
    ''' </summary>
    Public Const dm_30871 As String = "( Ctrl Shift "" )"
    Public Const dm_30872 As String = "Copy/Paste"
    Public Const dm_30873 As String = "3"
    Public Const dm_30874 As String = "Just do it"

    Public Const dm_30880 As String = "Copy Formula From Cell Above"
    Public Const dm_30881 As String = "( Ctrl ' )"
    Public Const dm_30882 As String = "Copy/Paste"
    Public Const dm_30883 As String = "3"
    Public Const dm_30884 As String = "Just do it"

    Public Const dm_30890 As String = "Insert (Copied) Cells"
    Public Const dm_30891 As String = "Alt ie"
    Public Const dm_30892 As String = "Cut/Copy/Move/Paste/Insert"
    Public Const dm_30893 As String = "5"
    Public Const dm_30894 As String = "Just do it"

    Public Const dm_30900 As String = "Insert Row"
    Public Const dm_30901 As String = "Alt ir"
    Public Const dm_30902 As String = "Insert New"
    Public Const dm_30903 As String = "5"
    Public Const dm_30904 As String = "Just do it"

    Public Const dm_30910 As String = "Insert Column"
    Public Const dm_30911 As String = "Alt ic"
    Public Const dm_30912 As String = "Insert New"
    Public Const dm_30913 As String = "5"
    Public Const dm_30914 As String = "Just do it"

    Public Const dm_30920 As String = "Copy/Move Sheet"
    Public Const dm_30921 As String = "Alt em"
    Public Const dm_30922 As String = "Cut/Copy/Move/Paste/Insert"
    Public Const dm_30923 As String = "3"
    Public Const dm_30924 As String = "Just do it"

    Public Const dm_30930 As String = "Insert Worksheet"
    Public Const dm_30931 As String = "Alt iw / Shift F11"
    Public Const dm_30932 As String = "Insert New"
    Public Const dm_30933 As String = "3"
    Public Const dm_30934 As String = "Just do it"

    Public Const dm_30940 As String = "Insert Chart Sheet"
    Public Const dm_30941 As String = "F11"
    Public Const dm_30942 As String = "Insert New"
    Public Const dm_30943 As String = "1"
    Public Const dm_30944 As String = "Just do it"

    Public Const dm_30950 As String = "Edit Delete Sheet"
    Public Const dm_30951 As String = "Alt el"
    Public Const dm_30952 As String = "Clear/Delete"
    Public Const dm_30953 As String = "3"
    Public Const dm_30954 As String = "Just do it"

    Public Const dm_30960 As String = "Highlight Direct Cell Precedents"
    Public Const dm_30961 As String = "( Ctrl [ )"
    Public Const dm_30962 As String = "Auditing"
    Public Const dm_30963 As String = "3"
    Public Const dm_30964 As String = "Just do it"

    Public Const dm_30970 As String = "Highlight Direct Cell Dependents"
    Public Const dm_30971 As String = "( Ctrl ] )"
    Public Const dm_30972 As String = "Auditing"
    Public Const dm_30973 As String = "3"
    Public Const dm_30974 As String = "Just do it"

    Public Const dm_30980 As String = "Highlight Indirect Cell Precedents"
    ''' <summary>
    ''' Braces and square brackets in dm_30961 to dm_30991 are ordinary characters in Visual Basic
    ''' strings and need no escaping.
    ''' </summary>
    Public Const dm_30981 As String = "( Ctrl { )"
    Public Const dm_30982 As String = "Auditing"
    Public Const dm_30983 As String = "3"
    Public Const dm_30984 As String = "Just do it"

    Public Const dm_30990 As String = "Highlight Indirect Cell Dependents"
    Public Const dm_30991 As String = "( Ctrl } )"
    Public Const dm_30992 As String = "Auditing"
    Public Const dm_30993 As String = "3"
    Public Const dm_30994 As String = "Just do it"

    Public Const dm_31000 As String = "Show Precedent Arrows"
    Public Const dm_31001 As String = "Alt tut"
    Public Const dm_31002 As String = "Auditing"
    Public Const dm_31003 As String = "3"
    Public Const dm_31004 As String = "Just do it"
    Public Const dm_31005 As String = "Refers to direct precedents"

    Public Const dm_31010 As String = "Show Dependent Arrows"
    Public Const dm_31011 As String = "Alt tud"
    Public Const dm_31012 As String = "Auditing"
    Public Const dm_31013 As String = "3"
    Public Const dm_31014 As String = "Just do it"
    Public Const dm_31015 As String = "Refers to direct dependents"

    Public Const dm_31020 As String = "Display Cell Formulas (Toggle)"
    Public Const dm_31021 As String = "( Ctrl ` )"
    Public Const dm_31022 As String = "Auditing"
    Public Const dm_31023 As String = "3"
    Public Const dm_31024 As String = "Just do it"

    Public Const dm_31030 As String = "Find"
    Public Const dm_31031 As String = "( Ctrl f ) / Alt ef / Shift F5"
    Public Const dm_31032 As String = "Auditing"
    Public Const dm_31033 As String = "4"
    Public Const dm_31034 As String = "Just do it"

    Public Const dm_31040 As String = "Replace"
    Public Const dm_31041 As String = "( Ctrl h ) / Alt ee"
    Public Const dm_31042 As String = "Auditing"
    Public Const dm_31043 As String = "4"
    Public Const dm_31044 As String = "Just do it"

    Public Const dm_31050 As String = "Edit Links"
    Public Const dm_31051 As String = "Alt ek"
    Public Const dm_31052 As String = "Auditing"
    Public Const dm_31053 As String = "3"
    Public Const dm_31054 As String = "Just do it"

    Public Const dm_31060 As String = "Window Freeze/Unfreeze"
    Public Const dm_31061 As String = "Alt wf"
    Public Const dm_31062 As String = "View"
    Public Const dm_31063 As String = "5"
    Public Const dm_31064 As String = "Just do it"

    Public Const dm_31070 As String = "Window Split"
    Public Const dm_31071 As String = "Alt ws"
    Public Const dm_31072 As String = "View"
    Public Const dm_31073 As String = "5"
    Public Const dm_31074 As String = "Just do it"

    Public Const dm_31080 As String = "Split Window Toggle"
    Public Const dm_31081 As String = "F6"
    Public Const dm_31082 As String = "View"
    Public Const dm_31083 As String = "3"
    Public Const dm_31084 As String = "Just do it"

    Public Const dm_31090 As String = "View Zoom"
    Public Const dm_31091 As String = "Alt vz"
    Public Const dm_31092 As String = "View"
    Public Const dm_31093 As String = "4"
    Public Const dm_31094 As String = "Just do it"

    Public Const dm_31100 As String = "View Page Breaks"
    Public Const dm_31101 As String = "Alt vp"
    Public Const dm_31102 As String = "View"
    Public Const dm_31103 As String = "3"
    Public Const dm_31104 As String = "Just do it"

    Public Const dm_31110 As String = "View Normal"
    Public Const dm_31111 As String = "Alt vn"
    Public Const dm_31112 As String = "View"
    Public Const dm_31113 As String = "3"
    Public Const dm_31114 As String = "Just do it"

    Public Const dm_31120 As String = "Insert Name (Define)"
    Public Const dm_31121 As String = "Alt ind / Ctrl F3"
    Public Const dm_31122 As String = "Other"
    Public Const dm_31123 As String = "5"
    Public Const dm_31124 As String = "Just do it"

    Public Const dm_31130 As String = "Insert Comment"
    Public Const dm_31131 As String = "Alt im / Shift F2"
    Public Const dm_31132 As String = "Other"
    Public Const dm_31133 As String = "3"
    Public Const dm_31134 As String = "Just do it"
    Public Const dm_31135 As String = "Use Shift F2 to edit comments as well"

    Public Const dm_31140 As String = "Edit Clear Comments"
    Public Const dm_31141 As String = "Alt eam"
    Public Const dm_31142 As String = "Other"
    Public Const dm_31143 As String = "3"
    Public Const dm_31144 As String = "Just do it"

    Public Const dm_31150 As String = "Insert Hyperlink"
    Public Const dm_31151 As String = "( Ctrl k ) / Alt ii"
    Public Const dm_31152 As String = "Other"
    Public Const dm_31153 As String = "2"
    Public Const dm_31154 As String = "Just do it"

    Public Const dm_31160 As String = "Insert Current Date"
    Public Const dm_31161 As String = "( Ctrl ; )"
    Public Const dm_31162 As String = "Other"
    Public Const dm_31163 As String = "3"
    Public Const dm_31164 As String = "Just do it"

    Public Const dm_31170 As String = "Insert Current Time"
    Public Const dm_31171 As String = "( Ctrl Shift : )"
    Public Const dm_31172 As String = "Other"
    Public Const dm_31173 As String = "3"
    Public Const dm_31174 As String = "Just do it"

    Public Const dm_31180 As String = "Bold"
    Public Const dm_31181 As String = "( Ctrl b )"
    Public Const dm_31182 As String = "Formatting - Font"
    Public Const dm_31183 As String = "5"
    Public Const dm_31184 As String = "Just do it"

    Public Const dm_31190 As String = "Italics"
    Public Const dm_31191 As String = "( Ctrl i )"
    Public Const dm_31192 As String = "Formatting - Font"
    Public Const dm_31193 As String = "5"
    Public Const dm_31194 As String = "Just do it"

    Public Const dm_31200 As String = "Underline"
    Public Const dm_31201 As String = "( Ctrl u )"
    Public Const dm_31202 As String = "Formatting - Font"
    Public Const dm_31203 As String = "5"
    Public Const dm_31204 As String = "Just do it"

    Public Const dm_31210 As String = "Strikethrough"
    Public Const dm_31211 As String = "( Ctrl 5 )"
    Public Const dm_31212 As String = "Formatting - Font"
    Public Const dm_31213 As String = "1"
    Public Const dm_31214 As String = "Just do it"

    Public Const dm_31220 As String = "Border Outline"
    Public Const dm_31221 As String = "( Ctrl Shift & )"
    Public Const dm_31222 As String = "Formatting - Borders"
    Public Const dm_31223 As String = "3"
    Public Const dm_31224 As String = "Just do it"

    Public Const dm_31230 As String = "Remove Borders"
    Public Const dm_31231 As String = "( Ctrl Shift _ )"
    Public Const dm_31232 As String = "Formatting - Borders"
    Public Const dm_31233 As String = "3"
    Public Const dm_31234 As String = "Just do it"

    Public Const dm_31240 As String = "Cell Formatting Dialog Box"
    Public Const dm_31241 As String = "( Ctrl 1 ) / Alt oe"
    Public Const dm_31242 As String = "Formatting"
    Public Const dm_31243 As String = "5"
    Public Const dm_31244 As String = "Just do it"

    Public Const dm_31250 As String = "Edit Clear Formats"
    Public Const dm_31251 As String = "Alt eaf"
    Public Const dm_31252 As String = "Formatting"
    Public Const dm_31253 As String = "3"
    Public Const dm_31254 As String = "Just do it"

    Public Const dm_31260 As String = "Column Autofit"
    Public Const dm_31261 As String = "Alt oca"
    Public Const dm_31262 As String = "Formatting - Rows/Columns"
    Public Const dm_31263 As String = "5"
    Public Const dm_31264 As String = "Just do it"

    Public Const dm_31270 As String = "Row Autofit"
    Public Const dm_31271 As String = "Alt ora"
    Public Const dm_31272 As String = "Formatting - Rows/Columns"
    Public Const dm_31273 As String = "2"
    Public Const dm_31274 As String = "Just do it"

    Public Const dm_31280 As String = "Column Width"
    Public Const dm_31281 As String = "Alt ocw"
    Public Const dm_31282 As String = "Formatting - Rows/Columns"
    Public Const dm_31283 As String = "4"
    Public Const dm_31284 As String = "Just do it"

    Public Const dm_31290 As String = "Row Height"
    Public Const dm_31291 As String = "Alt ort"
    Public Const dm_31292 As String = "Formatting - Rows/Columns"
    Public Const dm_31293 As String = "4"
    Public Const dm_31294 As String = "Just do it"

    Public Const dm_31300 As String = "Column Standard Width"
    Public Const dm_31301 As String = "Alt ocs"
    Public Const dm_31302 As String = "Formatting - Rows/Columns"
    Public Const dm_31303 As String = "1"
    Public Const dm_31304 As String = "Just do it"

    Public Const dm_31310 As String = "Group Rows/Columns"
    Public Const dm_31311 As String = "( Alt Shift Right Arrow )"
    Public Const dm_31312 As String = "Hiding"
    Public Const dm_31313 As String = "3"
    Public Const dm_31314 As String = "Just do it"

    Public Const dm_31320 As String = "Ungroup Rows/Columns"
    Public Const dm_31321 As String = "( Alt Shift Left Arrow )"
    Public Const dm_31322 As String = "Hiding"
    Public Const dm_31323 As String = "3"
    Public Const dm_31324 As String = "Just do it"

    Public Const dm_31330 As String = "Hide Rows"
    Public Const dm_31331 As String = "( Ctrl 9 )"
    Public Const dm_31332 As String = "Hiding"
    Public Const dm_31333 As String = "3"
    Public Const dm_31334 As String = "Just do it"

    Public Const dm_31340 As String = "Hide Columns"
    Public Const dm_31341 As String = "( Ctrl 0 )"
    Public Const dm_31342 As String = "Hiding"
    Public Const dm_31343 As String = "3"
    Public Const dm_31344 As String = "Just do it"

    Public Const dm_31350 As String = "Unhide Rows"
    Public Const dm_31351 As String = "( Ctrl Shift 9 )"
    Public Const dm_31352 As String = "Hiding"
    Public Const dm_31353 As String = "3"
    Public Const dm_31354 As String = "Just do it"

    Public Const dm_31360 As String = "Unhide Columns"
    Public Const dm_31361 As String = "( Ctrl Shift 0 )"
    Public Const dm_31362 As String = "Hiding"
    Public Const dm_31363 As String = "3"
    Public Const dm_31364 As String = "Just do it"

    ''' <summary>
    ''' The Windows category mixes Excel window commands with operating-system keys such as Alt Tab
    ''' and Ctrl Esc; the category text, not the kind of key, is what groups them.
    ''' </summary>
    Public Const dm_31370 As String = "Restore Window Size"
    Public Const dm_31371 As String = "Ctrl F5"
    Public Const dm_31372 As String = "Windows"
    Public Const dm_31373 As String = "3"
    Public Const dm_31374 As String = "Just do it"

    Public Const dm_31380 As String = "Minimize Window"
    Public Const dm_31381 As String = "Ctrl F9"
    Public Const dm_31382 As String = "Windows"
    Public Const dm_31383 As String = "3"
    Public Const dm_31384 As String = "Just do it"

    Public Const dm_31390 As String = "Maximize Window"
    Public Const dm_31391 As String = "Ctrl F10"
    Public Const dm_31392 As String = "Windows"
    Public Const dm_31393 As String = "3"
    Public Const dm_31394 As String = "Just do it"

    Public Const dm_31400 As String = "Close Window"
    Public Const dm_31401 As String = "Ctrl F4 / ( Ctrl w )"
    Public Const dm_31402 As String = "Windows"
    Public Const dm_31403 As String = "4"
    Public Const dm_31404 As String = "Just do it"

    Public Const dm_31410 As String = "Next Application"
    Public Const dm_31411 As String = "Alt Tab"
    Public Const dm_31412 As String = "Windows"
    Public Const dm_31413 As String = "5"
    Public Const dm_31414 As String = "Just do it"

    Public Const dm_31420 As String = "Previous Application"
    Public Const dm_31421 As String = "Alt Shift Tab"
    Public Const dm_31422 As String = "Windows"
    Public Const dm_31423 As String = "5"
    Public Const dm_31424 As String = "Just do it"

    Public Const dm_31430 As String = "Close Application"
    Public Const dm_31431 As String = "Alt F4"
    Public Const dm_31432 As String = "Windows"
    Public Const dm_31433 As String = "4"
    Public Const dm_31434 As String = "Just do it"

    Public Const dm_31440 As String = "Windows Start Menu"
    Public Const dm_31441 As String = "Ctrl Esc"
    Public Const dm_31442 As String = "Windows"
    Public Const dm_31443 As String = "5"
    Public Const dm_31444 As String = "Just do it"

    Public Const dm_31450 As String = "Spelling Check"
    Public Const dm_31451 As String = "F7"
    Public Const dm_31452 As String = "Other"
    Public Const dm_31453 As String = "3"
    Public Const dm_31454 As String = "Just do it"

    Public Const dm_31460 As String = "Tools Options"
    Public Const dm_31461 As String = "Alt to"
    Public Const dm_31462 As String = "Other"
    Public Const dm_31463 As String = "4"
    Public Const dm_31464 As String = "Just do it"

    Public Const dm_31470 As String = "Activate/Deactivate Menu Bar"
    Public Const dm_31471 As String = "F10 / Alt"
    Public Const dm_31472 As String = "Other"
    Public Const dm_31473 As String = "5"
    Public Const dm_31474 As String = "Just do it"
    Public Const dm_31475 As String = "Use arrows or menu accelerators to move through menu options"

    Public Const dm_31480 As String = "Show Right Click Menu"
    Public Const dm_31481 As String = "Shift F10"
    Public Const dm_31482 As String = "Other"
    Public Const dm_31483 As String = "4"
    Public Const dm_31484 As String = "Just do it"

    Public Const dm_31490 As String = "Next Toolbar"
    ''' <summary>
    ''' Ctrl Tab is also the first alternative in dm_30451, so the same keystroke text appears under
    ''' two commands in different categories.
    ''' </summary>
    Public Const dm_31491 As String = "Ctrl Tab"
    Public Const dm_31492 As String = "Other"
    Public Const dm_31493 As String = "3"
    Public Const dm_31494 As String = "Just do it"

    Public Const dm_31500 As String = "Previous Toolbar"
    ''' <summary>
    ''' This keystroke text is the same as dm_31481, so the two entries show identical keys.
    ''' </summary>
    Public Const dm_31501 As String = "Shift F10"
    Public Const dm_31502 As String = "Other"
    Public Const dm_31503 As String = "3"
    Public Const dm_31504 As String = "Just do it"

    Public Const dm_31510 As String = "Show/Hide Standard Toolbar"
    Public Const dm_31511 As String = "Ctrl 7"
    Public Const dm_31512 As String = "Other"
    Public Const dm_31513 As String = "1"
    Public Const dm_31514 As String = "Just do it"

    Public Const dm_31520 As String = "Run Macro"
    Public Const dm_31521 As String = "Alt F8"
    Public Const dm_31522 As String = "Other"
    Public Const dm_31523 As String = "3"
    Public Const dm_31524 As String = "Just do it"

    ''' <summary>
    ''' Priority 1 is the low end of the dm_5015 scale, shared here with entries such as Insert
    ''' Chart Sheet and Strikethrough.
    ''' </summary>
    Public Const dm_31530 As String = "Visual Basic Editor (Toggle w/ Excel)"
    Public Const dm_31531 As String = "Alt F11"
    Public Const dm_31532 As String = "Other"
    Public Const dm_31533 As String = "1"
    Public Const dm_31534 As String = "Just do it"

    ' Added on 3/18/09
    Public Const dm_31540 As String = "Help"
    Public Const dm_31541 As String = "F1"
    Public Const dm_31542 As String = "Other"
    Public Const dm_31543 As String = "5"
    Public Const dm_31544 As String = "Just do it"

    ' Added on 3/20/09
    Public Const dm_31550 As String = "Help (Context Sensitive)"
    Public Const dm_31551 As String = "Shift F1"
    Public Const dm_31552 As String = "Other"
    Public Const dm_31553 As String = "3"
    Public Const dm_31554 As String = "Just do it"

    '       bug 137 restore Hot Keys to default
    Public Const dm_31555 As String = "The default Hot Key settings could not be located on the server: "
    ''' <summary>
    ''' dm_31556 begins with a full stop and a space, so it continues the sentence that dm_31555
    ''' starts once a location is inserted: dm_31555, a server path, then dm_31556. The + operator
    ''' joins String operands, so the value with its vbCrLf breaks is still a compile-time constant.
    ''' dm_31555 to dm_31557 share numbers with the command block above but are message texts.
    ''' </summary>
    Public Const dm_31556 As String = ". " + vbCrLf +
                                      "Would you like to restore to the factory default Hot Key settings?" + vbCrLf +
                                      "Note:  Your firm may have customized the Hot Key settings and/or they may be specific to your regional keyboard layout. If you are offline you may wish to restore once you have connected to your firm's network. Clicking 'Yes' will restore Hot Keys specific to a U.S. keyboard layout."
    ''' <summary>
    ''' dm_31557 ends with a space so a location can be appended directly.
    ''' </summary>
    Public Const dm_31557 As String = "Default Hot Key settings could not be found in the expected location "
#End Region

#Region "Migration Constants"


    '******************************************************************************************
    '
    '   Migration functions
    '
    '******************************************************************************************
    Private ReadOnly MigrationApplicationNames As New Dictionary(Of String, String) From {
        {dmProductNamesSpreadsheetTools, "FastTrackXL"},
        {dmProductNamesExternalLinking, "XLink"},
        {"Presentation Tools", "PresLinkXL"}
    }

    ''' <summary>
    ''' Looks the name up as a key of MigrationApplicationNames, which maps each current name to its
    ''' earlier one: dmProductNamesExternalLinking's text gives "XLink", and "Presentation Tools"
    ''' gives "PresLinkXL". A name not in the table comes back unchanged. The dictionary uses its
    ''' default comparer, so matching is exact and case-sensitive. The field is ReadOnly and nothing
    ''' in this module adds or removes entries.
    ''' </summary>
    Public Function GetOldApplicationName(vApplication As String) As String
        Try
            Dim result As String

            ' TryGetValue fills result only on a hit; If then returns either the mapped old name
            ' or, on a miss, the input itself. A Nothing argument makes TryGetValue throw
            ' ArgumentNullException, which the Catch logs before returning Nothing.
            Return If(MigrationApplicationNames.TryGetValue(vApplication, result), result, vApplication)
        Catch ex As Exception
            Logger.LogError(ex)

            ' On failure callers get Nothing rather than an exception, so a Nothing result means
            ' the lookup failed, not that the name has no mapping.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reverse lookup: walks the dictionary's entries and returns the key whose value matches, so
    ''' "XLink" gives dmProductNamesExternalLinking's text. The three old names all differ, so at
    ''' most one entry can match and enumeration order cannot change the result. Unlike
    ''' GetOldApplicationName, matching goes through the EqualsIgnoreCase extension rather than the
    ''' dictionary's own comparer.
    ''' </summary>
    Public Function GetNewApplicationName(vApplication As String) As String
        Try
            For Each kvp As KeyValuePair(Of String, String) In MigrationApplicationNames
                If kvp.Value.EqualsIgnoreCase(vApplication) Then Return kvp.Key
            Next kvp

            ' No entry matched, so the input is returned as given, as GetOldApplicationName does
            ' for an unknown name.
            Return vApplication
        Catch ex As Exception
            Logger.LogError(ex)

            ' As in GetOldApplicationName, any exception is logged and turned into a Nothing
            ' result.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Shared Library Constants--moved here from mText.vb"
    '$ =============================================================================
    '$   String Freeze Point (Reserved for all SharedLibrary Strings)
    '$ =============================================================================


    '$ Constants used for Microsoft Office String Collections
    Public Const dmOfficeAppWord As String = "Microsoft Word"
    ''' <summary>
    ''' Full display names of the three Office applications, each beginning with "Microsoft ".
    ''' </summary>
    Public Const dmOfficeAppPPT As String = "Microsoft PowerPoint"
    Public Const dmOfficeAppExcel As String = "Microsoft Excel"

    ''' <summary>
    ''' dmInitStart and dmInitEnd are a matching pair of lower-case markers that differ only after
    ''' the underscore.
    ''' </summary>
    Public Const dmInitStart As String = "init_start"
    Public Const dmInitEnd As String = "init_end"

    '$ Constants for string display on dialogs which are currently passed from UI to COM EXE
    Public Const dmErrorGroupUngroupedOrDeleted As String = "The original group may have been ungrouped or deleted." & vbCrLf & vbCrLf &
                                                            "Please re-export to PowerPoint to restore the link"

    ''' <summary>
    ''' These messages use a single vbCrLf between sentences, while dmErrorGroupUngroupedOrDeleted
    ''' uses two in a row to leave a blank line.
    ''' </summary>
    Public Const dmImportChartSeletionIsInvalid As String = "Import Chart As Picture cannot be completed with a grouped object." & vbCrLf & "Please ungroup this chart or select a new one and try again."
    Public Const dmExportChartSeletionIsInvalid As String = "Export Chart As Picture cannot be completed with a grouped object." & vbCrLf & "Please ungroup this chart or select a new one and try again."

    Public Const dmImportShapeIsNotAGroup As String = "Please select a group in Excel to perform this operation."
    Public Const dmExportShapeIsNotAGroup As String = "Please select a valid Excel group to send to Microsoft PowerPoint as a picture."

    ''' <summary>
    ''' dmChartSeletionIsInvalid repeats the wording of the Import and Export versions without the
    ''' leading verb. The three are separate literals, so a wording change has to be made in each.
    ''' The Seletion spelling is part of the identifiers and must be used as written.
    ''' </summary>
    Public Const dmChartSeletionIsInvalid As String = "Chart As Picture cannot be completed with a grouped object." & vbCrLf & "Please ungroup this chart or select a new one and try again."

    Public Const dmMultipleOfficeVersionsOpen As String = "This linking operation cannot be completed because more than one version of a Microsoft Office application is running. To complete the operation, please verify that all running MS Office applications are the same version, and try again."

    ''' <summary>
    ''' The constant's name and its text differ (Online versus OnSettingsChange); any lookup sees
    ''' the stored text.
    ''' </summary>
    Public Const dmShouldNotifyOnlineSetting As String = "ShouldNotifyOnSettingsChange"

    '$ Constants for warning message on the dialogs related to PowerPoint Table 
    Public Const dmWarningSelectingLinkedTextInPowerPointTable As String = "Warning: The Linked Text you have selected is part of a PowerPoint table. Any changes to the structure of this PowerPoint table can cause all Linked Text in the table to become unlinked. It Is generally safe to insert or delete rows and columns to the right of or below all existing links in the table. However, inserting or deleting rows and columns to the left of or above any existing links will cause those links to become unlinked."
    Public Const dmWarningExportingCellAsTextToPowerPointTable As String = "The selected text in Excel is being exported into a PowerPoint table. Please be advised that any future changes to the structure of this PowerPoint table can cause all Linked Text in the table to become unlinked. It Is generally safe to insert or delete rows and columns to the right of or below all existing links in the table. However, inserting or deleting rows and columns to the left of or above any existing links will cause those links to become unlinked."
    Public Const dmWarningLinkedTextInPowerPointTable As String = "changes to the structure of this PowerPoint table can cause all Linked Text in the table to become unlinked. It Is generally safe to insert or delete rows and columns to the right of or below all existing links in the table. However, inserting or deleting rows and columns to the left of or above any existing links will cause those links to become unlinked."
#End Region

    ''' <summary>
    ''' The current product name for a name from before the renaming (GetOldApplicationName's
    ''' reverse): "FastTrackXL" gives "Spreadsheet Tools"; any other name comes back as given.
    ''' </summary>
    Public Function BelreVoAppNames(vOriginalName As String) As String
        ' Gives the same mapping as GetNewApplicationName but matches with the = operator, so case
        ' handling follows the project's Option Compare setting. There is no Try block, so an
        ' exception in the loop reaches the caller instead of becoming Nothing.
        For Each pair In MigrationApplicationNames
            If pair.Value = vOriginalName Then Return pair.Key
        Next
        ' A Nothing argument never matches, because = treats Nothing as an empty string and every
        ' stored value is non-empty; Nothing is then returned as given.
        Return vOriginalName
    End Function
    ''' <summary>
    ''' The RalroMex folder shared by the add-ins (EvtaTra's RalroMexCommonFolderPath).
    ''' </summary>
    Public Function CommonFolderPath() As String
        ' The path comes straight from EvtaTra.DMConstants on every call; this module keeps no
        ' copy of it.
        Return EvtaTra.DMConstants.RalroMexCommonFolderPath()
    End Function
End Module
