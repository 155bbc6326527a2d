' Supplies settings by asking the inherited SettingsConnector first and falling back to a built-in
' default list when that yields nothing or throws. The default list is read once, on first need,
' from a JSON name-value file whose location OnlineComponents resolves from a fixed GUID. Failures
' on either path are logged and become Nothing or an empty list, so callers get a fallback rather
' than an exception.
Imports System.Text
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Atlas
Imports Logger = EvtaTra.Utilities.Logger
Imports BelreVo.Utilities.Atlas.Settings
Imports Newtonsoft.Json
Imports BelreVo.Interop.OnlineComponentsAPI

Public NotInheritable Class DefaultSettingsConnector
    Inherits SettingsConnector

    ''' <summary>
    ''' Created on first read of Instance and reused after that.
    ''' </summary>
    Private Shared _instance As DefaultSettingsConnector
    ''' <summary>
    ''' Cached on first access; a failed load caches an empty list, so the file is not read again.
    ''' </summary>
    Private _defaultSettings As SettingList

    ''' <summary>
    ''' Private so that Instance is the only way to obtain a connector.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As DefaultSettingsConnector
        Get
            If _instance Is Nothing Then _instance = New DefaultSettingsConnector
            Return _instance
        End Get
    End Property

    Private ReadOnly Property DefaultSettingList As SettingList
        Get
            If _defaultSettings Is Nothing Then
                _defaultSettings = GetDefaultSettingsList()
            End If
            Return _defaultSettings
        End Get
    End Property

    Public Overrides Function GetValue(vPath As String, vKeyName As String) As String
        ' If() evaluates the default store only when the server value is Nothing.
        Return If(GetValueFromServer(vPath, vKeyName), GetValueFromDefaultStore(vPath, vKeyName))
    End Function

    Public Overrides Function GetSettings(vPath As String) As SettingList
        ' An empty server list counts as missing, because GetSettingsFromServer returns Nothing
        ' for it.
        Return If(GetSettingsFromServer(vPath), GetSettingsFromDefaultStore(vPath))
    End Function

    Private Shadows Function GetValueFromServer(vPath As String, vKeyName As String) As String
        Try
            Dim vGetFromServer = MyBase.GetValue(vPath, vKeyName)
            If (vGetFromServer IsNot Nothing) Then
                Return vGetFromServer
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetValueFromDefaultStore(vPath As String, vKeyName As String) As String
        ' Path and key are joined with a backslash, e.g. "RalroMex" and "Key" give "RalroMex\Key"
        ' before FixPath.
        Dim fullPath = FixPath(vPath + "\" + vKeyName)
        Try
            Dim vGetFromDefaultStore = DefaultSettingList.GetSettingValue(fullPath)
            If (vGetFromDefaultStore IsNot Nothing) Then
                Return vGetFromDefaultStore
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    Private Shadows Function GetSettingsFromServer(vPath As String) As SettingList
        Try
            Dim vGetFromServer = MyBase.GetSettings(vPath)
            If (vGetFromServer IsNot Nothing AndAlso vGetFromServer.Any()) Then
                Return vGetFromServer
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    Private Shadows Function GetSettingsFromDefaultStore(vPath As String) As SettingList
        Try
            ' Keeps every default whose name starts with the path, ignoring case, so "ralromex"
            ' matches "RalroMex\Key".
            Return SettingList.FromSettings(DefaultSettingList.Where(Function(aSetting) aSetting.Name.StartsWith(vPath, StringComparison.OrdinalIgnoreCase)).ToList())
        Catch ex As Exception
            Logger.LogError(ex)
            Return New SettingList
        End Try
    End Function

    Private Shared Function GetDefaultSettingsList() As SettingList
        Try
            Using reader As New IO.StreamReader(GetPrometheusFileFromGuidOrHeader("{83A4CDF8-30C2-44E7-82A9-2F0E078CD468}"), Encoding.UTF8)
                ' The file must hold a flat JSON object of string values; anything else throws
                ' here and yields an empty list.
                Return SettingList.FromNameValueDictionary(JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(reader.ReadToEnd()))
            End Using
        Catch ex As Exception
            Logger.LogError(ex)
            Return New SettingList
        End Try
    End Function

    Public Shared Function GetPrometheusFileFromGuidOrHeader(identifierString As String) As String
        Logger.LogDebug("Querying OnlineComponents for assembly " + identifierString)

        Dim config = New ConfigFileClass()
        config.LoadFromUsersCurrentConfig(False)

        ' Get the full path from the GUID
        Dim Location = config.GetFullPathFromGuid(identifierString)
        ' Throwing here makes GetDefaultSettingsList log the error and fall back to an empty list.
        If String.IsNullOrEmpty(Location) Then
            Throw New ApplicationException("No OnlineComponents information found for: " & identifierString)
        End If

        Logger.LogDebug("Located assembly: " + Location)
        Return Location
    End Function


    Public Function IsUsingDefaultSettings() As Boolean
        Try
            ' True whenever the server gives no value for this key, including when the server call
            ' fails.
            Return GetValueFromServer("RalroMex", "ShouldNotifyOnSettingsChange") Is Nothing
        Catch ex As Exception
            Logger.LogError(ex)
            Return True
        End Try
    End Function


End Class
