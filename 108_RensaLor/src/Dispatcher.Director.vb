Option Explicit On

Imports BelreVo.Interop.CoiDirector
Imports EvtaTra.Utilities

''' <summary>
''' The director's side of Dispatcher: the director creates it (RensaLor.Dispatcher), sets
''' CoiDirectorInternal for its Excel and hands it each event.
''' </summary>
Partial Public Class Dispatcher

    ''' <summary>The Excel add-in's ActionIDs (RalroMexExcel.X).</summary>
    Private Const ActionPrefix As String = "RalroMexExcel."

    Public WriteOnly Property CoiDirectorInternal As ICoiDirectorInternal Implements BelreVo.Interop.CoiDirector.ICoiComponent.CoiDirectorInternal
        Set(value As ICoiDirectorInternal)
            mDOM.CoiDirector = value
            If value Is Nothing Then Exit Property
            ' The commands run through the main thread's dispatcher: Excel's thread, which starts the dispatcher.
            MainThreadExecutor.Init(New DMVBLibB.iIntl.RegionStateSaver())
            mDOM.SettingsMgr = New Global.DMCoiCom.SettingsMgr With {.gSettingsMgr = value}
            If Not mDOM.Create(CType(value.Context.Application, Microsoft.Office.Interop.Excel.Application)) Then
                Logger.LogError("RensaLor: the dispatcher could not be created for Excel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The event's ActionID (RalroMexExcel.X) names this class's method X, its button tag the
    ''' argument and GetArguments the rest; the result goes back as the event's dm.RetVal.
    ''' GetDMCoiHandler answers the dispatcher itself, as Excel's DM handler. The first command ends
    ''' the timing of the first operation that loading the dispatcher started.
    ''' </summary>
    Public Sub ProcessCommand(coiEvent As ICoiEvent) Implements BelreVo.Interop.CoiDirector.ICoiComponent.ProcessCommand
        Dim lRetVal As Object = Nothing
        Dim lActionID As String = coiEvent.ActionID
        If lActionID.StartsWith(ActionPrefix, StringComparison.Ordinal) Then lActionID = lActionID.Substring(ActionPrefix.Length)
        Dim lErr As Integer
        If lActionID = "GetDMCoiHandler" Then
            lRetVal = Me
        Else
            lErr = CallByActionID(lActionID, Global.DMCoiCom.DMCoiLib.GetButtonTagFromCoiEvent(coiEvent), lRetVal, GetArguments(lActionID, coiEvent))
        End If
        If lErr <> 0 Then Logger.LogError("RensaLor: " & coiEvent.ActionID & " failed (" & lErr & ")")
        FirstOperationInitTime.EndAndWriteToUsageLog()
        coiEvent.SetProperty("dm.RetVal", lRetVal)
    End Sub

End Class
