Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public Class iGlobal

    ''' <summary>
    ''' Called by the task pane's linked item control: "RalroMexPowerPoint.ShowWizard". The Linked
    ''' Items Wizard on the active presentation, as Excel's RalroMexExcel.ShowLinkedItems opens its own.
    ''' </summary>
    Public Sub ShowWizard()
        Try
            Dim form As New fLinkedItems
            form.Show()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

End Class
End Namespace
