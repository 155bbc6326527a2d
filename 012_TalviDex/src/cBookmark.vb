' Plain holder pairing a workbook with a sheet name and a name.
Imports Microsoft.Office.Interop

Friend Class cBookmark
    Public Wkb As Excel.Workbook
    Public SheetName As String
    Public Name As String
End Class
