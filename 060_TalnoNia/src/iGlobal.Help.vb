Imports EvtaTra.Utilities

Partial Public Class iGlobal

    ''' <summary>
    ''' Opens the online help on the overview of presentation linking in Excel.
    ''' </summary>
    Public Sub ShowPresLinkHelp()
        Try
            DMVBLibB.OnlineAssistantConnector.LaunchOnlineHelp(rensaLorOnlineHelpModule, rensaLorOnlineHelpTopicOverview)
        Catch ex As Exception
            Logger.LogError("ShowPresLinkHelp failed.", ex)
        End Try
    End Sub

End Class
