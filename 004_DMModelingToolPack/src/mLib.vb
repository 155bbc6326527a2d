Imports BelreVo.Excel
Imports DMVBLibB.iEnum
Imports DMUtilities.DMUtilities
Imports DMXLLibB.DMXLLibB
Imports Excel = Microsoft.Office.Interop.Excel
Imports excel_app = Microsoft.Office.Interop.Excel.Application

Module mLib

#Region "Address and Label"

    ''' <summary>
    ''' Resolves the picker text through the string overload first, then returns focus to the picker
    ''' only if it is enabled.
    ''' </summary>
    Public Function RefEditRange(ByVal vRefEdit As EvtaTra.UIControls.CellRefPicker, Optional ByVal vRange As Excel.Range = Nothing, Optional ByVal vWks As Excel.Worksheet = Nothing, Optional ByVal vWkb As Excel.Workbook = Nothing, Optional ByVal vSingleCell As Boolean = False, Optional ByVal bSimpleAbort As Boolean = False, Optional ByVal vMultiPage As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabControl = Nothing, Optional ByVal vPage As Long = 0, Optional ByVal vSelected As Boolean = False) As Excel.Range
        With vRefEdit
            RefEditRange = RefEditRange(.Text, vRange, vWks, vWkb, vSingleCell, bSimpleAbort, vMultiPage, vPage, vSelected)
        End With
        If vRefEdit.IsEnabled Then
            vRefEdit.Focus()
        End If
    End Function

#End Region

    ''' <summary>
    ''' Returns True only if FileLen succeeds; any error, such as a missing file or bad path, skips
    ''' the assignment and leaves False.
    ''' </summary>
    Public Function FileExists(vFileFullName As String) As Boolean
        'Dim Safer skip error in loop with FileLen
        On Error GoTo LNoFile
        Call FileLen(vFileFullName)
        FileExists = True
LNoFile:
    End Function

End Module
