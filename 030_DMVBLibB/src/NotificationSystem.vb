' Detects when the online default settings for monitored hotkey and spreadsheet-tool keys differ
' from those seen on the last run, and tells the user with a message box. CheckAndNotifyForChanges
' returns at once if the connector reports it is using its default settings file. Otherwise it
' hands the work to a thread-pool worker. The worker applies the same filter to the current
' defaults and to the snapshot in LastDefaults.json under the settings folder, compares the two,
' and then overwrites the snapshot with all current defaults for the next run.
Imports EvtaTra.UIControls.ExtensionMethods
Imports EvtaTra.Utilities
Imports DMVBLibB.iFile
Imports Newtonsoft.Json
Imports Settings = BelreVo.Utilities.Atlas.Settings.Setting

Public Class NotificationSystem
    Private Const _localStoreFileName As String = "LastDefaults.json"
    Private ReadOnly _localStoreFilePath As String
    ''' <summary>
    ''' Key prefixes: any setting whose name starts with one of these is compared. The prefixes must
    ''' not overlap each other or the exact keys below, because GetFilteredSettingsFromList adds
    ''' each match to a SortedList and a second Add of the same key throws.
    ''' </summary>
    Private _hivesToMonitor As New List(Of String) From {
        "RalroMex/Hotkeys/Excel/Actions/",
        "RalroMex/Hotkeys/Excel/Mappings/Common/",
        "RalroMex/Spreadsheet Tools/Styles/",
        "RalroMex/Spreadsheet Tools/TableStyles/",
        "RalroMex/Spreadsheet Tools/RowColumnStyles/",
        "RalroMex/Spreadsheet Tools/Toggles/"
    }

    ''' <summary>
    ''' Exact keys, compared only when present; a prefix match is not enough for these.
    ''' </summary>
    Private _valuesToMonitor As New List(Of String) From {
        "RalroMex/Hotkeys/Excel/Keys/US"
    }

    Public Sub New(ByVal vSettingsPath As String)
        _localStoreFilePath = IO.Path.Combine(vSettingsPath, _localStoreFileName)
    End Sub
    Private Function OnlineSettings() As DefaultSettingsConnector
        Return DefaultSettingsConnector.Instance
    End Function
    Public Sub CheckAndNotifyForChanges()
        Try
            If OnlineSettings().IsUsingDefaultSettings Then
                Logger.LogError("Detected that we have defaulted to the DefaultSettings.json File. Notification System will not run.")
                Return
            End If

            Threading.ThreadPool.QueueUserWorkItem(
               Sub()
                   CheckAndNotifyForChangesInThread()
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub CheckAndNotifyForChangesInThread()
        Try
            ' A missing or non-Boolean flag makes Boolean.Parse throw, and that is logged like any
            ' other error here. With no saved snapshot, as on a first run, nothing is compared.
            ' UpdateLocalStore runs afterwards in every case, so the comparison must come first or
            ' it would only ever see equal data.
            If Boolean.Parse(OnlineSettings().GetValue("RalroMex", "ShouldNotifyOnSettingsChange")) AndAlso FileExists(_localStoreFilePath) Then
                VerifyAndNotifyIfChangeExists()
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        UpdateLocalStore()
    End Sub

    Private Sub VerifyAndNotifyIfChangeExists()
        Dim localStore As SortedList(Of String, String)
        Try
            localStore = JsonConvert.DeserializeObject(Of SortedList(Of String, String))(System.IO.File.ReadAllText(_localStoreFilePath))
            ' An unreadable snapshot, or one holding JSON null, returns without notifying, and the
            ' caller then replaces the file.
            If localStore Is Nothing Then Throw New InvalidOperationException
        Catch ex As Exception
            Logger.LogError("There was an error deserializing the local store file. Overriding with latest defaults.", ex)
            Return
        End Try

        Dim latestDefaults = GetFilteredSettingsFromList(GetDefaultsAsSortedList(), _hivesToMonitor, _valuesToMonitor)
        Dim filteredSettings = GetFilteredSettingsFromList(localStore, _hivesToMonitor, _valuesToMonitor)

        ' Both lists are sorted by key, so their JSON matches exactly when every kept key and
        ' value matches. Example: a Toggles key stored as True but now False gives different
        ' strings and a notice. A change under RalroMex/PresLink is filtered out of both lists and
        ' stays silent.
        Dim latestDefaultsJson = JsonConvert.SerializeObject(latestDefaults)
        Dim filteredSettingsJson = JsonConvert.SerializeObject(filteredSettings)

        If Not String.Equals(latestDefaultsJson, filteredSettingsJson) Then NotifyUser()
    End Sub

    Private Function GetFilteredSettingsFromList(settings As SortedList(Of String, String), monitoredHives As List(Of String), monitoredSettings As List(Of String)) As SortedList(Of String, String)
        Dim filteredSettings = New SortedList(Of String, String)

        For Each setting In settings
            For Each settingName In monitoredHives
                If setting.Key.StartsWith(settingName) Then filteredSettings.Add(setting.Key, setting.Value)
            Next
        Next

        For Each settingName In monitoredSettings
            Dim value As String
            If settings.TryGetValue(settingName, value) Then
                filteredSettings.Add(settingName, value)
            Else
                Logger.LogInfo("This just means that the value was probably removed from User Settings. Might even appear as a change in the notification system.")
            End If
        Next
        Return filteredSettings
    End Function

    Private Sub UpdateLocalStore()
        Try
            Dim lastDefaultsJson = JsonConvert.SerializeObject(GetDefaultsAsSortedList(), Formatting.Indented)

            System.IO.File.WriteAllText(_localStoreFilePath, lastDefaultsJson)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub NotifyUser()
        ' The dialog goes through MainThreadExecutor because this code runs on a thread-pool
        ' worker.
        MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                         Dim message = "One or more default settings in Northwind's Spreadsheet Tools and Hot Keys have been updated by the system administrator. Any previous customizations you had made will be respected and untouched." & vbCrLf & vbCrLf &
                                                                       "Please contact Northwind Support with any questions."
                                                         iScreen.DMMsgBox("", message, MsgBoxStyle.Question, "Northwind", Nothing, 0UI)
                                                     End Sub)
    End Sub

    Private Function GetDefaultsAsSortedList() As SortedList(Of String, String)
        Dim sortedList = New SortedList(Of String, String)

        ' A duplicate setting name makes Add throw, which aborts both the comparison and the
        ' snapshot write.
        For Each setting In OnlineSettings().GetDefaults()
            sortedList.Add(setting.Name, setting.Value)
        Next
        Return sortedList
    End Function
End Class
