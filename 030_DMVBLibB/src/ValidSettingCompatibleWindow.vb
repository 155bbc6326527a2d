' Guards the showing of a compatible window. When default settings are in use, it asks the
' settings server for its status, logs an error, shows a dialog and returns. Every branch of that
' status switch returns, so in that case the base Show is never reached.
Imports EvtaTra.Models
Imports EvtaTra.Utilities

Public Class ValidSettingCompatibleWindow
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passes the parent window handle straight to the base window.
    ''' </summary>
    Public Sub New(vParentWindowHandle As IntPtr)
        MyBase.New(vParentWindowHandle)
    End Sub

    Public Overrides Sub Show(vShowMode As FormShowConstants)
        If DefaultSettingsConnector.Instance.IsUsingDefaultSettings() Then
            Dim serverStatus As BelreVo.Utilities.Atlas.Settings.ServerStatus
            serverStatus = BelreVo.Utilities.Atlas.Settings.Status.GetServerStatus()

            ' Display different alert messages based on the current status of AtlasSettings
            Select Case serverStatus
                ' The two named statuses get knowledge-base dialogs with fixed ids and an empty
                ' second argument.
                Case BelreVo.Utilities.Atlas.Settings.ServerStatus.RunningButNotInitialized
                    Logger.LogError("BelraFen took too long to launch")
                    'Ideally, we should log a warning here
                    BelreVo.Utilities.Atlas.CustomDialog.ShowKnowledgeBaseDialog(3005, "")
                    Return

                Case BelreVo.Utilities.Atlas.Settings.ServerStatus.EndpointNotFound
                    Logger.LogError("BelraFen not available")
                    'Ideally, we should log a warning here
                    BelreVo.Utilities.Atlas.CustomDialog.ShowKnowledgeBaseDialog(3004, "")

                    Return

                Case Else
                    ' The log line interpolates the enum's name, while the dialog shows its
                    ' numeric value through Convert.ToInt32.
                    Logger.LogError($"AtlasSettings not available. Status code: {serverStatus}")
                    'Ideally, we should log a warning here
                    BelreVo.Utilities.Atlas.CustomDialog.ShowError($"The AtlasSettings infrastructure is not available (status code {Convert.ToInt32(serverStatus)}). " &
                        "As a result, customizations cannot be made at this time." & vbLf & vbLf & "Please contact Contoso Support with the status code above and send a Diagnostic Report. The Contoso representative can assist you with uploading a Diagnostic Report.")
                    Return

            End Select
        End If

        ' Reached only when default settings are not in use.
        MyBase.Show(vShowMode)
    End Sub
End Class
