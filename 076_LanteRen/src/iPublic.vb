Option Explicit On

Imports BelreVo.Interop.CoiDirector
Imports EvtaTra.Utilities

''' <summary>
''' The director's side of iPublic: it is created by the director, which sets CoiDirectorInternal
''' (the add-in is created for the director's Word) and hands it each event.
''' </summary>
Partial Public Class iPublic

    Private gDirector As ICoiDirectorInternal

    ''' <summary>The Word add-in's ActionIDs (DMCoiCom asks its handler as RalroMexWord.GetDMCoiHandler).</summary>
    Private Const ActionPrefix As String = "RalroMexWord."

    Public WriteOnly Property CoiDirectorInternal As ICoiDirectorInternal Implements BelreVo.Interop.CoiDirector.ICoiComponent.CoiDirectorInternal
        Set(value As ICoiDirectorInternal)
            gDirector = value
            If value Is Nothing Then Exit Property
            gStartedByCoi = True
            mDOM.SettingsMgr = New Global.DMCoiCom.SettingsMgr With {.gSettingsMgr = value}
            If Not Create(CType(value.Context.Application, Microsoft.Office.Interop.Word.Application), True) Then
                Logger.LogError("LanteRen: the add-in could not be created for Word")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The event's ActionID (RalroMexWord.X) names iGlobal's method X, its button tag the argument;
    ''' the method's result goes back as the event's dm.RetVal (an error is logged). GetDMCoiHandler
    ''' answers iGlobal itself, as the Word add-in's DM handler.
    ''' </summary>
    Public Sub ProcessCommand(coiEvent As ICoiEvent) Implements BelreVo.Interop.CoiDirector.ICoiComponent.ProcessCommand
        Dim lRetVal As Object = Nothing
        Dim lActionID As String = coiEvent.ActionID
        If lActionID.StartsWith(ActionPrefix, StringComparison.Ordinal) Then lActionID = lActionID.Substring(ActionPrefix.Length)
        Dim lErr As Integer
        If lActionID = "GetDMCoiHandler" Then
            lRetVal = gGlobal
        Else
            lErr = CallByActionID(lActionID, Global.DMCoiCom.DMCoiLib.GetButtonTagFromCoiEvent(coiEvent), lRetVal)
        End If
        If lErr <> 0 Then Logger.LogError("LanteRen: " & coiEvent.ActionID & " failed (" & lErr & ")")
        coiEvent.SetProperty("dm.RetVal", lRetVal)
    End Sub

End Class
