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

    ''' <summary>
    ''' Opens help for a help file's topic: a ToolPack help file opens the Modeling Tools module,
    ''' any other the Spreadsheet Tools module, with the context id as the topic.
    ''' </summary>
    Public Shared Sub DoSpawnHelp(vHelpFile As String,
                                  vContextId As Integer)

        Dim lModule As String = If(vHelpFile.Contains("ToolPack"), kModelingToolsOAModule, kSpreadSheetToolsOAModule)
        LaunchOnlineHelp(lModule, vContextId.ToString(Globalization.CultureInfo.InvariantCulture))

    End Sub

End Class
