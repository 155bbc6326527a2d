Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public Class iGlobal

    ''' <summary>
    ''' "RalroMexPowerPoint.ManageNames": the shapes of the active presentation, renamed in the
    ''' fManageNames window.
    ''' </summary>
    Public Sub ManageNames()
        Try
            Using form As New fManageNames
                form.Init(mDOM.HostApp.ActivePresentation)
                form.ShowDialog()
            End Using
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

End Class
End Namespace
