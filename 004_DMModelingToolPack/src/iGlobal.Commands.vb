''' <summary>
''' The tool pack's commands as the dispatcher (108's ModelingDispatcher) calls them: each tool's
''' dialog shown over Excel, or the tool run on Excel's selection. Each one catches and logs its
''' exceptions, so none is thrown back to its caller.
''' </summary>
Partial Public Class iGlobal

    ''' <summary>
    ''' The font settings a dialog keeps under its name and registry string, with their defaults.
    ''' </summary>
    Function NewFontProperties(ByVal vFormName As String, ByVal vRegString As String, Optional ByVal vDefBold As Boolean = False, Optional ByVal vDefItalic As Boolean = False) As iFontProperties
        ' Only stores the four values on a new iFontProperties; no registry access happens here,
        ' and bold and italic default to False when omitted.
        Return New iFontProperties With {.FormName = vFormName, .RegString = vRegString, .DefBold = vDefBold, .DefItalic = vDefItalic}
    End Function

    ''' <summary>
    ''' Runs the command whose name mConst lists at vIndex (0: Add Growth Driver ... 10: Convert CAGR).
    ''' </summary>
    Sub RunMacro(ByVal vIndex As Object)
        ' CInt rounds halves to even, so 9.5 runs case 10 and 2.5 runs case 2; a value that cannot
        ' convert throws here, and RunMacro has no Try of its own.
        Select Case CInt(vIndex)
            Case 0 : AddGrowthDriver()
            Case 1 : AddRatioDriver()
            Case 2 : AddPriceVolumeDriver()
            Case 3 : AddMarketShareDriver()
            Case 4 : AddMultipleDriver()
            Case 5 : AddLookupTable()
            Case 6 : ReplicateModule()
            Case 7 : SummarizeSumParts()
            Case 8 : SumContribution()
            Case 9 : InsertCAGR()
            ' Cases 9 and 10 both reach ShowInsertOrConvertCAGRWindow with no argument, so the
            ' index does not tell the window which command was asked for.
            Case 10 : ConvertCAGR()
            ' Negative indexes and those above 10 are logged instead of thrown, with the original
            ' value converted by CStr.
            Case Else : EvtaTra.Utilities.Logger.LogError("No tool pack command at " & CStr(vIndex))
        End Select
    End Sub

    Sub ShowOptions()

        Try

            ' A new dialog is built on each call and its ShowDialog result is not read.
            Call New Options().ShowDialog()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub ShowHelp()

        Try

            DMVBLibB.OnlineAssistantConnector.LaunchOnlineHelp(dmMTOnlineHelpModule, dmMTOnlineHelpTopicOverview)

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub AddGrowthDriver()

        Try

            Call New fGrowthDriver().ShowDialog()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub AddRatioDriver()

        Try

            Call New fRatioDriver().ShowDialog()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub AddPriceVolumeDriver()
        ' The three product drivers share one form and differ only in the mode passed on.
        ShowProductBuildup(dmProductModePriceVolume)
    End Sub

    Sub AddMarketShareDriver()
        ShowProductBuildup(dmProductModeMarketShare)
    End Sub

    Sub AddMultipleDriver()
        ShowProductBuildup(dmProductModeOther)
    End Sub

    Private Sub ShowProductBuildup(ByVal vMode As Long)

        Try

            ' The object initializer sets Mode after the constructor has run, so the constructor
            ' cannot see the mode; it is in place before ShowDialog.
            Call New fProductBuildup With {.Mode = vMode}.ShowDialog()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub AddLookupTable()

        Try

            Call New fLookupTable().ShowDialog()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub ReplicateModule()

        Try

            ' TryCast gives Nothing when the selection is not a Range, such as a chart or shape,
            ' so Replicate opens with no source range instead of failing here.
            Call New Replicate With {.SrcRange = TryCast(HostApp.Selection, Microsoft.Office.Interop.Excel.Range)}.ShowDialog()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub SummarizeSumParts()

        Try

            ' CType throws when the selection is not a Range, and the Catch logs it; with a Range,
            ' the rows are written under the selection at once, with no dialog.
            mSumParts.SummarizeSumParts(CType(HostApp.Selection, Microsoft.Office.Interop.Excel.Range))

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub SumContribution()

        Try

            mSumParts.SumContribution(CType(HostApp.Selection, Microsoft.Office.Interop.Excel.Range))

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub InsertCAGR()

        Try

            ' Same window as ConvertCAGR.
            mToolpack.ShowInsertOrConvertCAGRWindow()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Sub ConvertCAGR()

        Try

            mToolpack.ShowInsertOrConvertCAGRWindow()

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

End Class
