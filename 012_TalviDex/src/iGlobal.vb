''' <summary>
''' Public command surface whose methods each forward to a module routine inside Try/Catch, so a
''' failure is logged and never reaches the caller. Most failures go to Logger.LogError, while the
''' two examples methods log warnings with a message prefix. RunMacro turns a number into one of
''' four actions. ExportSheet depends on mDOM.HostApp, which iPublic.NewPublic stores, so it must
''' run after that call.
''' </summary>
Public Class iGlobal

    Sub AutoResizeCommentsOnSelectedSheets()

        ' The caller receives no signal of failure here or in the other wrappers; the exception is
        ' only logged.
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

    Sub QuickDivide()

        Try

            mMacros.QuickDivide()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub QuickMultiply()

        Try

            mMacros.QuickMultiply()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub FootnoteSuperscript()

        Try

            mMacros.FootnoteSuperscript()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub QuickVersionUp()

        Try

            mMacros.QuickVersionUp()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub ResetUsedRange()

        Try

            mMacros.ResetUsedRange()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Public Sub UpdateSpreadsheetAndModelingToolExamples()
        Try
            ExamplesWorkbook.GetExamples()
        Catch ex As System.Exception
            ' Failure is logged as a warning, not an error, with a descriptive prefix.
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

    ''' <summary>
    ''' Runs the macro that a FastTrackMacro number names (147: merge and rotate), as the
    ''' dispatcher, hot keys and the caller task pane run them; another number runs nothing.
    ''' </summary>
    Public Sub RunMacro(vIndex As Object)
        Try
            ' CInt accepts a numeric string, so "147" runs MergeAndRotate. A non-numeric value
            ' throws, and the outer Catch logs it.
            Select Case CInt(vIndex)
                Case FastTrackMacro.ApplyRowStyleToggle1
                    mMacros.ApplyRowStyleToggle1()
                Case FastTrackMacro.ApplyColumnStyleToggle1
                    mMacros.ApplyColumnStyleToggle1()
                Case FastTrackMacro.ToggleBlackFontsSetting
                    oDMXLLib.BlackFontsSettings(False).ToggleAutoColor()
                Case 147
                    mMacros.MergeAndRotate()
                Case Else
                    ' An unmatched number is logged with its value and nothing runs; no exception
                    ' is raised.
                    EvtaTra.Utilities.Logger.LogError("No FastTrack macro " & CStr(vIndex))
            End Select
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    '=============================================================================
    Public Sub ExportSheet()

        Try

            ' No active workbook means no form is shown.
            If Not mDOM.HostApp.ActiveWorkbook Is Nothing Then
                Dim fExportSheet As New fExportSheet
                ' A new form instance is created on each call.
                fExportSheet.Show(EvtaTra.Models.FormShowConstants.STAY_ON_TOP)
            Else
                ' Returns silently; nothing is logged in this case.
                Exit Sub
            End If

        Catch ex As System.Exception
            ' Any failure while creating or showing the form is logged with this message.
            EvtaTra.Utilities.Logger.LogError("Could not create fExportSheet", ex)
        End Try

    End Sub

End Class
