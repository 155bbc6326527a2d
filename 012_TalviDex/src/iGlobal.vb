''' <summary>
''' Entry points for global commands. Each one catches and logs its exceptions, so none is
''' thrown back to its caller.
''' </summary>
Public Class iGlobal

    Sub AutoResizeCommentsOnSelectedSheets()

        Try

            CommentTool.AutoResizeCommentsOnSelectedSheets()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub ToggleSign()

        Try

            mMacros.ToggleSign()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Public Sub UpdateSpreadsheetAndModelingToolExamples()
        Try
            ExamplesWorkbook.GetExamples()
        Catch ex As System.Exception
            ' A failed fetch is logged as a warning, not an error.
            EvtaTra.Utilities.Logger.LogWarning("Could not update Spreadsheet tools and modeling examples: ", ex, 3)
        End Try
    End Sub

    Public Sub DisplayHotKeyPrint()
        Try
            ExamplesWorkbook.GetHotKeyPrint()
        Catch ex As System.Exception
            EvtaTra.Utilities.Logger.LogWarning("Could not display print workbook: ", ex, 3)
        End Try
    End Sub

    '=============================================================================
    Public Sub ExportSheet()

        Try

            ' With no active workbook, the command returns silently without showing the form.
            If Not mDOM.HostApp.ActiveWorkbook Is Nothing Then
                Dim fExportSheet As New fExportSheet
                fExportSheet.Show(EvtaTra.Models.FormShowConstants.STAY_ON_TOP)
            Else
                Exit Sub
            End If

        Catch ex As System.Exception
            EvtaTra.Utilities.Logger.LogError("Could not create fExportSheet", ex)
        End Try

    End Sub

End Class
