Option Strict On
Option Explicit On

Imports BelreVo.Utilities.Atlas

Imports BrataRex.IHelpSystem

''' <summary>
''' Class that defines the interface to the tools that connects to the Online Assistant.
''' </summary>
Public NotInheritable Class OnlineAssistantConnector
    Private Const kSpreadSheetToolsOAModule As String = "Spreadsheet_Tools"
    Private Const kModelingToolsOAModule As String = "Modeling_Tools"

    ''' <summary>
    ''' The private constructor blocks instances, so only the shared members are used.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Launches the online assistant for the given module and topic.
    ''' </summary>
    Public Shared Sub LaunchOnlineHelp(vModule As String,
                                       vTopic As String)

        ' Module and topic are passed through exactly as given.
        OnlineAssistantHelper.LaunchOnlineAssistant(vModule, vTopic)

    End Sub

End Class
