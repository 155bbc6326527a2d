' Reads the Excel hotkey configuration from online settings and builds HotkeyModel entries from
' it. Actions are JSON ActionModel values keyed by the last segment of their setting name.
' Mappings pair a key with an action name, merging a Common set with the set of the region stored
' under CurrentRegion, and the region's entries win. Hotkeys joins the active mappings to the
' actions, and the save and restore methods write changes back. Nothing is cached, so each read
' fetches the settings again.
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports EvtaTra.Utilities.ExtensionMethods.StringExtensions
Imports EvtaTra.Utilities
Imports Newtonsoft.Json

Public Class HotkeyData
    ''' <summary>
    ''' gets an instance of onlinesettings; Module-level variable to use for accessing online settings with the
    ''' DUtilities Atlas settings
    ''' </summary>
    ''' <returns>DefaultSettingsConnector instance</returns>
    Private Shared Function OnlineSettings() As DefaultSettingsConnector
        Return DefaultSettingsConnector.Instance
    End Function

    ''' <summary>
    ''' Changing this value redirects MappingsPath on its next use, and with it OverlayMappings and
    ''' SaveChangedMappings.
    ''' </summary>
    Public Shared Property Region() As String
        Get
            Return OnlineSettings().GetValue(OnlineSettingsConstants.HotkeysExcel, "CurrentRegion")
        End Get
        Set

            OnlineSettings().SetValue(OnlineSettingsConstants.HotkeysExcel, "CurrentRegion", Value)
        End Set
    End Property

    Private Shared ReadOnly Property MappingsPath() As String
        Get
            ' A region "R" gives "RalroMex/Hotkeys/Excel/Mappings/R".
            Return OnlineSettingsConstants.HotkeysExcelMappings & "/" & Region
        End Get
    End Property

    Public Shared ReadOnly Property Actions() As Dictionary(Of String, ActionModel)
        Get
            Dim actionsXml = New Dictionary(Of String, ActionModel)()

            Try
                Dim settings = OnlineSettings().GetSettings(OnlineSettingsConstants.HotkeysExcelActions)
                ' Each setting has its own Try, so a malformed JSON value or a repeated key is
                ' logged and skipped while the rest load; for a repeated key the first entry
                ' stays.
                For Each setting In settings
                    Try
                        Dim key = ExtractEndingFromDatabasePath(setting.Name)
                        Dim value = JsonConvert.DeserializeObject(Of ActionModel)(setting.Value)
                        value.Name = key
                        actionsXml.Add(key, value)
                    Catch ex As Exception
                        Logger.LogError("An error occured while attempting to load the following action: " & setting.Name, ex)
                    End Try
                Next
            Catch ex As Exception
                ' A failure outside the per-item block returns the entries added so far, which is
                ' none if the list itself could not be read.
                Logger.LogError("Unable to load the Actions from the database.", ex)
            End Try
            Return actionsXml
        End Get
    End Property

    Public Shared ReadOnly Property Mappings() As Dictionary(Of String, String)
        Get
            Try
                Dim commonRegionMappings = CommonMappings
                Dim overlayRegionMappings = OverlayMappings

                For Each e In commonRegionMappings
                    If Not overlayRegionMappings.ContainsKey(e.Key) Then
                        overlayRegionMappings.Add(e.Key, e.Value)
                    End If
                Next

                ' Example: Common {K1→A, K2→B} and region {K1→Deleted} merge to {K1→Deleted,
                ' K2→B}, because Common entries were added only for absent keys. K1 is filtered
                ' out here, giving {K2→B}, which is how a region hides a Common mapping.
                Dim filteredRegionMappings = (From item In overlayRegionMappings
                                              Where Not IsMappingActive(item.Value)).ToList()

                ' Except compares whole key-value pairs, so exactly the filtered entries are
                ' removed.
                Return overlayRegionMappings.Except(filteredRegionMappings).ToDictionary(Function(x) x.Key, Function(y) y.Value)

            Catch ex As Exception
                Logger.LogError(ex)
                Return New Dictionary(Of String, String)
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property CommonMappings() As Dictionary(Of String, String)
        Get
            Return RetrieveRegionMappings(OnlineSettingsConstants.HotkeysExcelMappingsCommon)
        End Get
    End Property

    Private Shared ReadOnly Property OverlayMappings() As Dictionary(Of String, String)
        Get
            Return RetrieveRegionMappings(MappingsPath)
        End Get
    End Property

    ''' <summary>
    ''' Any failure, including two settings whose names end alike, discards all entries read and
    ''' returns an empty dictionary for that path.
    ''' </summary>
    Private Shared Function RetrieveRegionMappings(vRegion As String) As Dictionary(Of String, String)
        Try

            Dim settings = OnlineSettings().GetSettings(vRegion)
            Dim regionMappings = New Dictionary(Of String, String)
            For Each setting In settings
                regionMappings.Add(ExtractEndingFromDatabasePath(setting.Name), setting.Value)
            Next
            Return regionMappings
        Catch ex As Exception
            Logger.LogError(ex)
            Return New Dictionary(Of String, String)
        End Try
    End Function

    Public Shared ReadOnly Property Hotkeys() As Dictionary(Of String, HotkeyModel)
        Get
            Try
                Dim hotkeysDictionary = New Dictionary(Of String, HotkeyModel)
                Dim mapping = Mappings
                Dim vActions = Actions
                ' The key definitions of the region, read on first use.
                Dim vKeys As iKeyCollection = (New iHotKeys).GetKeys()

                For Each vMap In mapping
                    Dim vActionItem As ActionModel = Nothing

                    ' Mappings that name an action absent from Actions are skipped, so the result
                    ' can be smaller than Mappings.
                    vActions.TryGetValue(vMap.Value, vActionItem)
                    If (vActionItem IsNot Nothing) Then
                        Dim vHotkeyItem = New HotkeyModel(vActionItem) With {.DefaultKey = vMap.Key, .HotKey = vMap.Key, .IsAdmin = vKeys.IsAdminKey(vMap.Key)}
                        hotkeysDictionary.Add(vMap.Key, vHotkeyItem)
                    End If
                Next
                Return hotkeysDictionary
            Catch ex As Exception
                Logger.LogError("Unable to retrieve the Hot Keys from the database.", ex)
                ' Unlike the other readers, a failure here returns Nothing rather than an empty
                ' dictionary.
                Return Nothing
            End Try
        End Get
    End Property

    Public Shared Function Keys(vRegion As String) As String
        Try
            Return OnlineSettings().GetValue(OnlineSettingsConstants.HotkeysExcelKeys, vRegion)
        Catch ex As Exception
            Logger.LogError("Unable to get Keys.xml from database", ex)
            Return Nothing
        End Try
    End Function

    Public Shared Sub SaveChangedMappings(vHotkeys As HotkeyCollection)
        Try
            ' Only changed hotkeys are written, each under the current region's MappingsPath with
            ' DefaultKey as the key name; an error stops the loop but keeps the earlier writes.
            For Each vHotkey In vHotkeys.Values
                If (vHotkey.HasChanged) Then
                    OnlineSettings().SetValue(MappingsPath, vHotkey.DefaultKey, vHotkey.SaveValue)
                End If
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Shared Sub RestoreDefaults(vRegion As String)
        ' Uses the region passed in rather than Region, and resets DisableHotkeys along with the
        ' mappings.
        Dim path As String = OnlineSettingsConstants.HotkeysExcelMappings & "/" & vRegion
        OnlineSettings().RestoreDefaults(path)
        OnlineSettings().RestoreSingleDefault(OnlineSettingsConstants.HotkeysExcel, "DisableHotkeys")
    End Sub

    Public Shared Sub SaveDisableHotkeysState(vValue As Boolean)
        OnlineSettings().SetValue(OnlineSettingsConstants.HotkeysExcel, "DisableHotkeys", CStr(vValue))
    End Sub

    Private Shared Function IsMappingActive(vValue As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(vValue) OrElse vValue.EqualsIgnoreCase(OnlineSettingsConstants.DeletedFlag) Then Return False
            Return True
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    Private Shared Function ExtractEndingFromDatabasePath(vName As String) As String
        Try
            ' Examples: "RalroMex/Hotkeys/Excel/Actions/Copy" gives "Copy"; "X/Y/" splits into
            ' "X", "Y" and "" and gives "Y/"; a name with no "/" comes back whole; a Nothing name
            ' returns Nothing.
            Dim pathsplit = vName.Split("/"c)
            If vName.EndsWith("/") Then
                ' Return the item before the ending '/'
                Return pathsplit(pathsplit.Count() - 2) & "/"
            Else
                Return pathsplit(pathsplit.Count() - 1)
            End If

        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetActionByActionID(vActionID As String) As ActionModel
        Try
            ' Actions is rebuilt from settings on every call. The first action with a matching
            ' ActionID is returned, and Nothing when none matches or reading fails.
            For Each z In Actions.Values
                If z.ActionID.EqualsIgnoreCase(vActionID) Then
                    Return z
                End If
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return Nothing
    End Function
End Class
