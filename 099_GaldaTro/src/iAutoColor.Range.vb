Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class iAutoColor

    ''' <summary>
    ''' Colours the fonts of every cell of vRange by the AutoColor rules, as the entry of each cell
    ''' would, except that a font colour the user chose to ignore is kept. One settings cache serves
    ''' the whole range; empty cells stay as they are.
    ''' </summary>
    Public Sub AutoColorRange(ByVal vRange As Excel.Range, Optional ByVal colorSettings As iColorSettingsCache = Nothing)
        Try
            If vRange Is Nothing Then Return
            colorSettings = If(colorSettings, New iColorSettingsCache())
            For Each cell As Excel.Range In vRange.Cells
                Dim newColor? = DetermineFontColorOfTarget(New AutoColorDirectTarget(cell), colorSettings, True)
                If newColor.HasValue Then FontColorApplier.Invoke(cell, newColor.Value)
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Switches AutoColor's "On" setting (AutoColorOn) to its other state.
    ''' </summary>
    Public Sub ToggleAutoColorOn()
        mDOM.AutoColorProduct.DMProductSetRegKeyValue(dmRegAutoColorOn, CStr(Not AutoColorOn), False, "", DMVBLibB.iWinAPI.HKEY_CURRENT_USER)
    End Sub

End Class
