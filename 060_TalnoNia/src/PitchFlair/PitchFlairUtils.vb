' Turns an Excel range into comma-separated text, one line per row, which SmartFitToPPT passes to
' mXLDLL.SendToPPT. Cells are read through Rows and Cells, so fields follow the range's own row
' and column order.
Imports Microsoft.Office.Interop.Excel
Namespace PitchFlair
Public Class PitchFlairUtils
    ''' <summary>
    ''' Serialize a range into a CSV representation
    ''' </summary>
    ''' <param name="range">Range to be converted</param>
    Public Shared Function ConvertRangeToCsv(range As Microsoft.Office.Interop.Excel.Range) As String
        Dim sb As String = ""
        For i As Integer = 1 To range.Rows.Count
            Dim row As Microsoft.Office.Interop.Excel.Range = range.Rows(i)
            Dim rowVal As String = ""
            For j As Integer = 1 To range.Columns.Count
                Dim cell As Microsoft.Office.Interop.Excel.Range = row.Cells(j)
                ' An empty cell's Value is Nothing, so cellVal is Nothing. Every Contains test
                ' then gives Nothing, neither branch runs, and the cell adds an empty field.
                Dim cellVal = cell.Value?.ToString()
                ' A value holding a comma, any line break or a double quote is wrapped in quotes,
                ' with inner quotes doubled. For example, a,b becomes "a,b", and say "hi" becomes
                ' "say ""hi""".
                If cellVal?.Contains(",") Or cellVal?.Contains(vbCrLf) Or cellVal?.Contains(vbLf) Or cellVal?.Contains(vbCr) Then
                    rowVal &= """" & cellVal.Replace("""", """""") & """"
                ElseIf cellVal?.Contains("""") Then
                    rowVal &= """" & cellVal.Replace("""", """""") & """"
                Else
                    rowVal &= cellVal
                End If

                rowVal &= ","
            Next

            ' Drops only the separator after the last cell, so trailing empty fields keep their
            ' commas: 1, x,y and an empty cell give 1,"x,y",
            If rowVal.EndsWith(",") Then rowVal = rowVal.Remove(rowVal.Length - 1)

            sb &= rowVal
            sb &= Environment.NewLine
        Next

        ' Rows are joined by Environment.NewLine with no final line break; a range with no rows
        ' gives an empty string.
        Return If(sb.EndsWith(Environment.NewLine), sb.Remove(sb.Length - Environment.NewLine.Length), sb)
    End Function
End Class
End Namespace
