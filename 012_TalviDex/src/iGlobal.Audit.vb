Partial Public Class iGlobal

    ''' <summary>
    ''' The audit belongs to Excel Link: its action (ActionID_ExcelLink_Audit) is handed to the COI
    ''' director, which passes it to the component that handles it.
    ''' </summary>
    Public Sub RunAudit()
        RunLogged(Sub() Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(HostApp, ActionID_ExcelLink_Audit))
    End Sub

End Class
