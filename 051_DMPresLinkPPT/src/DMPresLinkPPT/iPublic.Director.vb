Option Explicit On

Imports BelreVo.Interop.CoiDirector
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
''' <summary>
''' The director's side of iPublic: it is created by the director, which sets CoiDirectorInternal
''' (the add-in is created for the director's PowerPoint) and hands it each event.
''' </summary>
Partial Public Class iPublic

    Private gDirector As ICoiDirectorInternal

    ''' <summary>The PowerPoint add-in's ActionIDs (DMCoiCom asks its handler as RalroMexPowerPoint.GetDMCoiHandler).</summary>
    Private Const ActionPrefix As String = "RalroMexPowerPoint."

    Public WriteOnly Property CoiDirectorInternal As ICoiDirectorInternal Implements ICoiComponent.CoiDirectorInternal
        Set(value As ICoiDirectorInternal)
            gDirector = value
            If value Is Nothing Then Exit Property
            gStartedByCoi = True
            mDOM.SettingsMgr = New Global.DMCoiCom.SettingsMgr With {.gSettingsMgr = value}
            If Not Create(CType(value.Context.Application, Microsoft.Office.Interop.PowerPoint.Application), True) Then
                Logger.LogError("DMPresLinkPPT: the add-in could not be created for PowerPoint")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The event's ActionID (RalroMexPowerPoint.X) names iGlobal's method X, its button tag the
    ''' argument; the method's result goes back as the event's dm.RetVal (an error is logged).
    ''' GetDMCoiHandler answers iGlobal itself, as the PowerPoint add-in's DM handler.
    ''' </summary>
    Public Sub ProcessCommand(coiEvent As ICoiEvent) Implements ICoiComponent.ProcessCommand
        Dim lRetVal As Object = Nothing
        Dim lActionID As String = coiEvent.ActionID
        If lActionID.StartsWith(ActionPrefix, StringComparison.Ordinal) Then lActionID = lActionID.Substring(ActionPrefix.Length)
        Dim lErr As Integer
        If lActionID = "GetDMCoiHandler" Then
            lRetVal = gGlobal
        Else
            lErr = CallByActionID(lActionID, Global.DMCoiCom.DMCoiLib.GetButtonTagFromCoiEvent(coiEvent), lRetVal)
        End If
        If lErr <> 0 Then Logger.LogError("DMPresLinkPPT: " & coiEvent.ActionID & " failed (" & lErr & ")")
        coiEvent.SetProperty("dm.RetVal", lRetVal)
    End Sub

End Class
End Namespace
