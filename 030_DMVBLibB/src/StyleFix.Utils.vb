' Saves a style setting while keeping the colours already stored for it. When a current value
' exists and is not the text "Deleted" (any case), its AsCellColor, AsBorderColor and AsFontColor
' replace those in the incoming JSON. The merged JSON is then re-serialised in camel case before
' saving; otherwise the incoming value is saved unchanged.
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports Newtonsoft.Json.Linq

Public NotInheritable Class StyleFixConnector
    Public Shared Function OnlineSettings() As DefaultSettingsConnector
        Return DefaultSettingsConnector.Instance
    End Function

    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared Sub SetValue(vPath As String, vKeyName As String, vValue As String)
        Try
            Dim existingStyle As String = OnlineSettings.GetValue(vPath, vKeyName)

            If existingStyle IsNot Nothing AndAlso Not existingStyle.EqualsIgnoreCase("Deleted") Then
                Dim oldStyle As JObject = JObject.Parse(existingStyle)
                Dim newStyle As JObject = JObject.Parse(vValue)

                ' A missing or non-integer stored colour throws. The catch then logs it, nothing
                ' is saved and the error goes on to the caller.
                newStyle("AsCellColor") = Integer.Parse(oldStyle("AsCellColor"))
                newStyle("AsBorderColor") = Integer.Parse(oldStyle("AsBorderColor"))
                newStyle("AsFontColor") = Integer.Parse(oldStyle("AsFontColor"))

                ' Example: a stored AsCellColor of 255 and an incoming AsCellColor of 0 save 255.
                vValue = JsonHelper.SerializeToCamelCaseJson(Of JObject)(newStyle)
            End If

            OnlineSettings().SetValue(vPath, vKeyName, vValue)
        Catch ex As Exception
            Logger.LogError("An error occurred while trying to fix a style before saving", ex)
            Throw
        End Try
    End Sub
End Class
