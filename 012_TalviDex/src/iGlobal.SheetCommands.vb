''' <summary>
''' The sheet, window, table and row/column commands (mSheetCommands), as the dispatcher calls
''' them. Each catches and logs its exceptions.
''' </summary>
Partial Public Class iGlobal

    ''' <summary>
    ''' Runs the command and hands any exception to the logger instead of letting it reach the
    ''' caller, so a failing command simply ends; every command in this class, RunAudit included,
    ''' goes through it.
    ''' </summary>
    Private Sub RunLogged(vCommand As Action)
        Try
            vCommand()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub MaxWindowSize()
        RunLogged(AddressOf mSheetCommands.MaxWindowSize)
    End Sub

    Public Sub WindowMaximize()
        RunLogged(AddressOf mSheetCommands.WindowMaximize)
    End Sub

    Public Sub WindowToggle()
        RunLogged(AddressOf mSheetCommands.WindowToggle)
    End Sub

    Public Sub WindowTopHalf()
        ' The four half-window commands differ only in their arguments: top and bottom change the
        ' second value from 0 to 0.5, left and right the first, while the other two stay 1 and 0.5
        ' or 0.5 and 1.
        RunLogged(Sub() mSheetCommands.PlaceWindow(0, 0, 1, 0.5))
    End Sub

    Public Sub WindowBottomHalf()
        RunLogged(Sub() mSheetCommands.PlaceWindow(0, 0.5, 1, 0.5))
    End Sub

    Public Sub WindowLeftHalf()
        RunLogged(Sub() mSheetCommands.PlaceWindow(0, 0, 0.5, 1))
    End Sub

    Public Sub WindowRightHalf()
        RunLogged(Sub() mSheetCommands.PlaceWindow(0.5, 0, 0.5, 1))
    End Sub

    Public Sub WindowCenter()
        RunLogged(AddressOf mSheetCommands.WindowCenter)
    End Sub

    Public Sub Gridlines()
        RunLogged(AddressOf mSheetCommands.Gridlines)
    End Sub

    Public Sub FirstWorksheet()
        ' One method serves both ends: False picks the first worksheet, True the last.
        RunLogged(Sub() mSheetCommands.ActivateEndWorksheet(False))
    End Sub

    Public Sub LastWorksheet()
        RunLogged(Sub() mSheetCommands.ActivateEndWorksheet(True))
    End Sub

    Public Sub ResetUsedRanges()
        RunLogged(Sub() mSheetCommands.ResetUsedRanges())
    End Sub

    Public Sub CleanUpNames()
        RunLogged(Sub() mSheetCommands.CleanUpNames())
    End Sub

    Public Sub ShiftDecimalLeft()
        ' True shifts the decimal left and False right, as ShiftDecimalRight shows.
        RunLogged(Sub() mSheetCommands.ShiftDecimal(True))
    End Sub

    Public Sub ShiftDecimalRight()
        RunLogged(Sub() mSheetCommands.ShiftDecimal(False))
    End Sub

    Public Sub WrapText()
        RunLogged(AddressOf mSheetCommands.WrapText)
    End Sub

    Public Sub ApplyRightIndentToggle()
        RunLogged(AddressOf mSheetCommands.ApplyRightIndentToggle)
    End Sub

    Public Sub ToggleCase()
        RunLogged(AddressOf mSheetCommands.ToggleCase)
    End Sub

    Public Sub IncreaseTableSize()
        ' The step is +1 here and -1 in DecreaseTableSize; both go through the same method.
        RunLogged(Sub() mSheetCommands.ChangeTableSize(1))
    End Sub

    Public Sub DecreaseTableSize()
        RunLogged(Sub() mSheetCommands.ChangeTableSize(-1))
    End Sub

    Public Sub AdjustRows()
        RunLogged(AddressOf mSheetCommands.AdjustRows)
    End Sub

    Public Sub AdjustColumns()
        RunLogged(AddressOf mSheetCommands.AdjustColumns)
    End Sub

    Public Sub ToggleList()
        RunLogged(AddressOf mSheetCommands.ToggleList)
    End Sub

    ''' <summary>
    ''' Applies the user's table style toggle vNumber (1 to 5).
    ''' </summary>
    Public Sub ApplyMyTableStyleToggle(vNumber As Integer)
        ' The lambda captures vNumber so that RunLogged still receives an Action without
        ' arguments.
        RunLogged(Sub() mSheetCommands.ApplyMyTableStyleToggle(vNumber))
    End Sub

    ''' <summary>
    ''' Shows the table formatting wizard (fApplyStyleToTable).
    ''' </summary>
    Public Sub TableFormattingWizard()
        ' A new form is built on every call; Call is needed because a Visual Basic statement can't
        ' begin with New.
        RunLogged(Sub() Call New VbaForms.fApplyStyleToTable().Show(EvtaTra.Models.FormShowConstants.Modal))
    End Sub

    Public Sub ReturnToAuditedCell()
        ' Unlike its neighbours this goes to mSmartDepsPrecs, the module SmartDependents also
        ' starts from.
        RunLogged(AddressOf mSmartDepsPrecs.ReturnToAuditedCell)
    End Sub

    Public Sub CopyRowColInfo()
        RunLogged(AddressOf mSheetCommands.CopyRowColInfo)
    End Sub

    Public Sub PasteRowColInfo()
        RunLogged(AddressOf mSheetCommands.PasteRowColInfo)
    End Sub

    Public Sub CopyExactFormulas()
        RunLogged(AddressOf mSheetCommands.CopyExactFormulas)
    End Sub

    Public Sub PasteExactFormulas()
        RunLogged(AddressOf mSheetCommands.PasteExactFormulas)
    End Sub

    ''' <summary>
    ''' Shows Excel's Macro dialog, from which the user runs a macro.
    ''' </summary>
    Public Sub RunMacro()
        ' Opens Excel's built-in Run dialog through mDOM's host application; the user picks what
        ' runs in that dialog.
        RunLogged(Sub() mDOM.HostApp.Dialogs(Microsoft.Office.Interop.Excel.XlBuiltInDialog.xlDialogRun).Show())
    End Sub

End Class
