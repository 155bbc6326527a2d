Imports Microsoft.Office.Interop

Public Class iIntlXL
    ' General
    Private Const kUS As Short = 1
    ''' <summary>
    ''' Private constants, so only code inside iIntlXL can use them.
    ''' </summary>
    Private Const kLOCAL As Short = 2
End Class
