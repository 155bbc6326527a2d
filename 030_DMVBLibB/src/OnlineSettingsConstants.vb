''' <summary>
''' This class defines constants to be used as the path parameter on calls to online settings.
''' </summary>
Public NotInheritable Class OnlineSettingsConstants
    ''' <summary>
    ''' Every path below starts with this root, which SettingsConnector.IsAnAtlasSetting tests as a
    ''' case-insensitive prefix.
    ''' </summary>
    Public Const RalroMexRoot As String = "RalroMex"
    Public Const SpreadsheetSettings As String = "RalroMex/Spreadsheet Tools"
    Public Const SpreadsheetToggles As String = "RalroMex/Spreadsheet Tools/Toggles"
    Public Const SpreadsheetStyles As String = "RalroMex/Spreadsheet Tools/Styles"
    Public Const SpreadsheetRowColumnStyles As String = "RalroMex/Spreadsheet Tools/RowColumnStyles"
    Public Const SpreadsheetTableStyles As String = "RalroMex/Spreadsheet Tools/TableStyles"
    Public Const ModelingSettings As String = "RalroMex/ModelingToolPack"
    Public Const AutoColorSettings As String = "RalroMex/AutoColor"
    Public Const UndoRedoSettings As String = "RalroMex/UndoRedo"
    Public Const FastTrackSettings As String = "RalroMex/FastTrack"
    ''' <summary>
    ''' This is a setting value, not a path: HotkeyData treats a mapping whose value matches it as
    ''' inactive.
    ''' </summary>
    Public Const DeletedFlag As String = "Deleted"

    Public Const HotkeysRoot As String = "RalroMex/Hotkeys"
    ''' <summary>
    ''' Holds the CurrentRegion and DisableHotkeys keys that HotkeyData reads and writes.
    ''' </summary>
    Public Const HotkeysExcel As String = "RalroMex/Hotkeys/Excel"
    Public Const HotkeysExcelActions As String = "RalroMex/Hotkeys/Excel/Actions"
    ''' <summary>
    ''' A region's mappings sit at this path plus "/" and the region name; Common is read the same
    ''' way.
    ''' </summary>
    Public Const HotkeysExcelMappings As String = "RalroMex/Hotkeys/Excel/Mappings"
    Public Const HotkeysExcelMappingsCommon As String = "RalroMex/Hotkeys/Excel/Mappings/Common"
    Public Const HotkeysExcelKeys As String = "RalroMex/Hotkeys/Excel/Keys"

    Public Const PresLinkRoot As String = "RalroMex/PresLink"
    Public Const PitchlyRoot As String = "RalroMex/Pitchly"

    ''' <summary>
    ''' Unlike the paths above, this has no root prefix.
    ''' </summary>
    Public Const AvailableRegions As String = "AvailableRegions"

End Class
