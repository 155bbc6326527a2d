Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public Class iGlobal

    ''' <summary>
    ''' Called by the ribbon: "RalroMexPowerPoint.ShowLinkedItems". The Linked Items Wizard on the
    ''' active presentation, as Excel's RalroMexExcel.ShowLinkedItems opens its own.
    ''' </summary>
    Public Sub ShowLinkedItems()
        Try
            Dim form As New fLinkedItems
            form.Show()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

End Class
End Namespace
