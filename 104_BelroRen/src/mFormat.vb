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
    Else
      'Replace "ExcelXLACurChar" with DMCurCharToReplace"
      vCell.NumberFormatLocal = vCell.NumberFormatLocal.Replace(ExcelXLACurChar, DMCurCharToReplace)
    End If
  End Sub

End Module
