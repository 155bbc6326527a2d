Imports System.IO
Imports EvtaTra.Utilities
Imports BelreVo.Interop.AtlasSettings
Imports BelreVo.Utilities.Atlas
Imports Logger = EvtaTra.Utilities.Logger
Imports BelreVo.Utilities.Atlas.Settings

''' <summary>
''' SettingsConnector is the baseclass for all the Settings Connectors. It implements the default class that connects to the 
''' Online Settings.
''' 
''' The slight complexity is how SettingsConnector and DefaultSettingsConnector work...
''' 
''' Normally SettingsConnector is the base class to DefaultSettingsConnector as can be seen.
''' 
''' However in DMAutoColor or DMPresLink, their own custom XXXXSettingsConnector classes begin by subclassing SettingsConnector.
'''             Public Class AutoColorSettingsConnector
'''                 Inherits SettingsConnector
''' In this version of settings-connector there is a bit of magic with a Shared _settings variable which is used
''' by all instances of SettingsConnector, so you don't get multiple instances of the underlying Atlas settings client.
''' </summary>
Public Class SettingsConnector
    Implements IAtlasSettingsClient

    ''' <summary>
    ''' On Windows Path.Combine joins with a backslash, giving "RalroMex\Registry".
    ''' </summary>
    Private Shared ReadOnly RalromexRegistryPath As String = Path.Combine("RalroMex", "Registry")


    ''' <summary>
    ''' Shared by every instance and subclass, so the process holds one client.
    ''' </summary>
    Private Shared _settings As IAtlasSettingsClient

    'Use a lazily loaded singleton for the settings class
    Private Shared ReadOnly Property Settings() As IAtlasSettingsClient
        Get
            ' If creation fails with ClientCreationFailedException, a NullSettingsClient is cached
            ' and never retried for the life of the process. Other exceptions propagate to the
            ' caller.
            If _settings Is Nothing Then
                Try
                    _settings = New SettingsClient()
                Catch ex As ClientCreationFailedException
                    Logger.LogError(ex)
                    _settings = New NullSettingsClient()
                End Try
            End If
            Return _settings
        End Get
    End Property

    ''' <summary>
    ''' Gets the value of a setting at the given path
    ''' </summary>
    ''' <param name="vPath"></param>
    ''' <returns>The setting value</returns>
    Public Overridable Function GetValue(vPath As String, vKeyName As String) As String _
        Implements ISettingsClient.GetValue
        ' Errors are logged and return Nothing, the same result as a missing value.
        Try
            Return Settings.GetValue(FixPath(vPath), vKeyName)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' SetValue called to set a setting
    ''' </summary>
    ''' <param name="vPath">e.g. the Spreadsheet Tools/Toggles\autocolorenabled path</param>
    ''' <param name="vKeyName">typically config</param>
    ''' <param name="vValue"></param>
    Public Sub SetValue(vPath As String, vKeyName As String, vValue As String) _
        Implements ISettingsClient.SetValue
        Try
            'Test if the value has changed and skip the write if not.
            'Prevents sending messages to atlas settings if we didn't even change the value.
            Dim ValueBeingOverwritten As String = GetValue(vPath, vKeyName)
            If vValue <> ValueBeingOverwritten Then
                Settings.SetValue(FixPath(vPath), vKeyName, vValue)
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get a settings list
    ''' </summary>
    ''' <param name="vPath"></param>
    ''' <returns>setting list</returns>
    ''' <remarks>If you think it was not found in the setting DB, you are not passing it the right path. MSG Fastrack
    ''' for an example</remarks>
    Public Overridable Function GetSettings(vPath As String) As SettingList _
        Implements IAtlasSettingsClient.GetSettings
        ' Returns Nothing on failure, so callers looping over the result must expect it.
        Try
            Return Settings.GetSettings(FixPath(vPath))
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Call settings defaults
    ''' </summary>
    Public Overridable Function GetDefaults() As SettingList _
        Implements IAtlasSettingsClient.GetDefaults
        Try
            Return Settings.GetDefaults()
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restorting a desired setting
    ''' </summary>
    ''' <param name="vPath">path</param>
    Public Sub RestoreDefaults(vPath As String) _
        Implements ISettingsClient.RestoreDefaults

        Try
            ' Unlike get and set, the path here is not passed through FixPath, so callers must
            ' already use forward slashes.
            Settings.RestoreDefaults(vPath)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restoring default settings
    ''' </summary>
    ''' <param name="vPath"></param>
    ''' <param name="vName"></param>
    Public Sub RestoreSingleDefault(vPath As String, vName As String) _
        Implements ISettingsClient.RestoreSingleDefault

        Try
            ' Also not passed through FixPath.
            Settings.RestoreSingleDefault(vPath, vName)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Determines if a given path is an Online Setting
    ''' </summary>
    ''' <param name="vPath">The path in question</param>
    ''' <returns>Whether vPath is an Atlas Setting</returns>
    Public Shared Function IsAnAtlasSetting(vPath As String) As Boolean
        ' This is a case-insensitive prefix test. "ralromex\Registry\A" gives False and
        ' "RalroMex/Hotkeys" gives True.
        Return vPath.StartsWith("RalroMex", True, Nothing) AndAlso Not vPath.StartsWith(RalromexRegistryPath, True, Nothing)
    End Function


    ''' <summary>
    ''' Replaces \ with / in the path
    ''' </summary>
    ''' <param name="vPath">path to fix</param>
    ''' <returns>The fixed path</returns>
    Protected Shared Function FixPath(vPath As String) As String
        ' "A\B\C" becomes "A/B/C".
        Return vPath.Replace("\", "/")
    End Function

End Class
