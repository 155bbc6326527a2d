Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The smart commands as the dispatcher (108) runs them; each catches and logs its exceptions as
''' the other entry points do.
''' </summary>
Partial Public Class iGlobal

    Public Sub SmartCopyRight()
        Try
            mSmartCommands.SmartCopy(True)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub SmartCopyDown()
        Try
            mSmartCommands.SmartCopy(False)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub SmartFillNumbers()
        Try
            mSmartCommands.SmartFillNumbers()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub SmartFillDates()
        Try
            mSmartCommands.SmartFillDates()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the row spacing form when its "show" setting is on (Cancel ends the command), then
    ''' copies the formula down with the saved formula and reference spacings.
    ''' </summary>
    Public Sub SmartFormulaRowSpacing()
        Try
            Dim s As cUserSettings = mSmartCommands.LoadedUserSettings()
            If s.bSmartFmlaRowSpacingShow AndAlso Not mSmartCommands.SpacingFormConfirmed(True) Then Return
            mSmartCommands.SmartFormula(False, s.SmartFmlaRowSpacingFmlaRows, True, s.SmartFmlaRowSpacingReferenceRows)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub SmartFormulaColumnSpacing()
        Try
            Dim s As cUserSettings = mSmartCommands.LoadedUserSettings()
            If s.bSmartFmlaColSpacingShow AndAlso Not mSmartCommands.SpacingFormConfirmed(False) Then Return
            mSmartCommands.SmartFormula(True, s.SmartFmlaColSpacingFmlaCols, False, s.SmartFmlaColSpacingReferenceCols)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the formula across the selected row while its references move down one row a column.
    ''' </summary>
    Public Sub SmartFormulaTranspose()
        Try
            mSmartCommands.SmartFormula(True, 1, True, 1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub SmartPrecedents()
        Try
            ' The active cell's formula is traced; a cell without one has no precedents to show.
            Dim originCell As Excel.Range = mDOM.HostApp.ActiveCell
            If originCell Is Nothing OrElse Not CBool(originCell.HasFormula) Then Return
            mSmartCommands.ShowSmartPrecedents(originCell)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub SmartDependents()
        Try
            mSmartDepsPrecs.InitSmartDependents()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub AddBookmark()
        Try
            mSmartCommands.AddBookmark()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The user settings form, on a scratch workbook that is closed with it.
    ''' </summary>
    Public Sub ShowUserSettings()
        Try
            mSmartCommands.LoadedUserSettings()
            Using scratch As New ScratchWorkbook()
                Dim form As New VbaForms.fUserSettings(scratch)
                form.ShowDialog()
            End Using
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Function CustomSmartCycleInfo() As Object
        Try
            Return mSmartCommands.CustomSmartCycleInfo()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    Public Sub ApplySmartCycleStyle(ByVal vCustomSmartCycleNum As Integer, ByVal vStyleNum As Integer)
        Try
            mSmartCommands.ApplySmartCycleStyle(vCustomSmartCycleNum, vStyleNum)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup menu XML of the toggle that vToggleName (a user settings field) names; empty when
    ''' it can't be built.
    ''' </summary>
    Public Function ToggleMenu(ByVal vToggleName As String) As String
        Try
            Return mSmartCommands.ToggleMenu(vToggleName)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return ""
        End Try
    End Function

End Class
