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

    ''' <summary>
    ''' The range an address typed in a picker names: on vWks, or on a sheet of vWkb it names, else
    ''' in Excel's active workbook; vRange (the caller's default) when the text is blank; with
    ''' vSingleCell its first cell, with vSelected selected. Nothing when the text names no range:
    ''' unless bSimpleAbort, the page holding the picker (vMultiPage, vPage) is shown and the user
    ''' told.
    ''' </summary>
    Public Function RefEditRange(ByVal vText As String, Optional ByVal vRange As Excel.Range = Nothing, Optional ByVal vWks As Excel.Worksheet = Nothing, Optional ByVal vWkb As Excel.Workbook = Nothing, Optional ByVal vSingleCell As Boolean = False, Optional ByVal bSimpleAbort As Boolean = False, Optional ByVal vMultiPage As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabControl = Nothing, Optional ByVal vPage As Long = 0, Optional ByVal vSelected As Boolean = False) As Excel.Range
        Dim text As String = Trim(vText).TrimStart("="c)
        If text = "" Then Return vRange
        Dim result As Excel.Range = Nothing
        Try
            Dim bang As Integer = text.LastIndexOf("!"c)
            If bang < 0 AndAlso vWks IsNot Nothing Then
                result = vWks.Range(text)
            ElseIf bang > 0 AndAlso vWkb IsNot Nothing Then
                result = CType(vWkb.Worksheets(text.Substring(0, bang).Trim("'"c)), Excel.Worksheet).Range(text.Substring(bang + 1))
            Else
                result = New BelreVo.Utilities.Office.Excel.ExcelApplication(HostApp).GetRange(text)
            End If
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogDebug("No range at " & text, ex)
            result = Nothing
        End Try
        If result Is Nothing Then
            If Not bSimpleAbort Then
                If vMultiPage IsNot Nothing Then vMultiPage.SelectedIndex = CInt(vPage)
                MsgBox("""" & vText & """ is not a valid reference.", MsgBoxStyle.Exclamation)
            End If
            Return Nothing
        End If
        If vSingleCell Then result = result.Cells(1, 1)
        If vSelected Then result.Select()
        Return result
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
