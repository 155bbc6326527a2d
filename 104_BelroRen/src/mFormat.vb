Imports Excel = Microsoft.Office.Interop.Excel

Module mFormat

  Public Sub ApplyCurrencyFormatToCell(vCell As Excel.Range, vStyle As DMLinkLibB.iDMStyle)
    Dim DMCurCharToReplace As String
    If vStyle.HasNumberTypeChar Then
      DMCurCharToReplace = vStyle.NumberTypeChar
    End If
    Dim ExcelXLACurChar As String = CStr(HostApp.International(Excel.XlApplicationInternational.xlCurrencyCode))
    vCell.NumberFormat = NumberFormatStringCurrency("$")
    ' NumberFormat was written with "$", so NumberFormatLocal shows the locale currency symbol. A
    ' matching style symbol is escaped with a backslash to stay literal. Otherwise the locale
    ' symbol is swapped for the style symbol.
    If ExcelXLACurChar.Equals(DMCurCharToReplace) Then
      'Replacement of "$" is not necessary.
      vCell.NumberFormatLocal = vCell.NumberFormatLocal.ToString.Replace(DMCurCharToReplace, $"\{DMCurCharToReplace}")
    ElseIf DMCurCharToReplace IsNot Nothing Then
      'Replace "ExcelXLACurChar" with DMCurCharToReplace"
      vCell.NumberFormatLocal = vCell.NumberFormatLocal.Replace(ExcelXLACurChar, DMCurCharToReplace)
    End If
  End Sub

  ''' <summary>
  ''' The user's currency number format (NFSCurrency) with vCurrencyChar as its currency sign.
  ''' </summary>
  Public Function NumberFormatStringCurrency(vCurrencyChar As String) As String
    Return GetBasicSetting(dmRegNFSCurrency, dmDefaultNFSCurrency).Replace("$", vCurrencyChar)
  End Function

  ''' <summary>
  ''' Formats a linked cell as its source's style asks: with vApplyNumberFormat, the user's number
  ''' format for the style's number type; a style with no number type takes the general format
  ''' when the value is a number.
  ''' </summary>
  Public Sub ApplyDMStyleToXLCell(vCell As Excel.Range, vStyle As DMLinkLibB.iDMStyle, vIsTableCell As Boolean, vTableCell As Object, vApplyNumberFormat As Boolean, vValue As Object)
    If vStyle Is Nothing Then Return
    If Not vApplyNumberFormat Then Return
    Select Case If(vStyle.HasNumberType, vStyle.NumberType, DMLinkLibB.iDMStyle.dmStyleNumberType.dmNumberTypeGeneral)
      Case DMLinkLibB.iDMStyle.dmStyleNumberType.dmNumberTypeCurrency
        ApplyCurrencyFormatToCell(vCell, vStyle)
      Case DMLinkLibB.iDMStyle.dmStyleNumberType.dmNumberTypePercent
        vCell.NumberFormat = GetBasicSetting(dmRegNFSPercent, dmDefaultNFSPercent)
      Case DMLinkLibB.iDMStyle.dmStyleNumberType.dmNumberTypeMultiple
        vCell.NumberFormat = GetBasicSetting(dmRegNFSMultiple, dmDefaultNFSMultiple)
      Case DMLinkLibB.iDMStyle.dmStyleNumberType.dmNumberTypeGeneral
        If IsNumeric(vValue) Then vCell.NumberFormat = GetBasicSetting(dmRegNFSGeneral, dmDefaultNFSGeneral)
    End Select
  End Sub
End Module
