' Removes outdated user settings: it downloads a JSON object mapping "group/key" paths to values,
' and for each entry whose currently saved value equals the listed value it restores that setting
' to its default. A failed download throws before anything changes; a failure on one entry is
' logged and the loop moves on to the next.
Imports EvtaTra.Utilities
Imports BelreVo.Interop.DataService
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Public Module Migration
    Public Sub CleanupSettings()
        Dim dataExecutor = New Executor()

        ' Call the API to get the settings that need to be removed
        Dim requestJson As IRequest = dataExecutor.CreateRequest("WorkstationFiles", "ralromex/atlas_settings_cleanup_list.json")
        Dim responseJson As IResponse = dataExecutor.Execute(requestJson)

        If Not responseJson.RequestSucceeded() Then
            Throw New Exception("No data was retrieved for settings cleanup. Aborting.")
        End If

        Dim settingsList = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(responseJson.DataAsString)
        Dim expression = "(^.*)(/)(.*)"
        Dim groupName As String
        Dim keyName As String

        For Each settingPair In settingsList
            Try
                Dim r = New Regex(expression, RegexOptions.ECMAScript)
                ' The greedy first group takes everything up to the last slash, so a/b/c gives
                ' group a/b and key c; a path without a slash has no match and ends in the logged
                ' exception.
                groupName = r.Matches(settingPair.Key)(0).Groups(1).Value
                keyName = r.Matches(settingPair.Key)(0).Groups(3).Value
                Dim savedVal = OnlineSettings.GetValue(groupName, keyName)
                ' Settings the user has changed to any other value are left alone.
                If settingPair.Value.Equals(savedVal) Then
                    CType(OnlineSettings(), DMVBLibB.SettingsConnector).RestoreSingleDefault(groupName, keyName)
                End If
            Catch ex As Exception
                Logger.LogError($"An error occurred while trying to see if the following key needed to be cleaned up: {settingPair.Key}", ex)
            End Try
        Next
    End Sub
End Module
