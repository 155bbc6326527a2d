' Table helpers. One collects every non-blank, trimmed cell text of an HTML table. Another turns a
' collection of text ranges into a one-column table for the library, formatting each cell as it is
' filled. A private timer helper formats the time since a stored mark and moves the mark forward.
Option Explicit On

Imports DMLinkLibB
Imports DMUtilities

Partial Module mTable
    ''' <summary>
    ''' Timer counts seconds since midnight. With rTime 10.0 and Timer 12.5 this returns " Elapsed:
    ''' 2.50 sec" and sets rTime to 12.5, so the next call measures from now.
    ''' </summary>
    Private Function Elapsed(ByRef rTime As Single) As String
        Elapsed = " Elapsed: " & Format(Timer - rTime, "0.00") & " sec"
        rTime = Timer
    End Function

    Public Function GetAllTableCells(ByVal table As mshtml.IHTMLTable) As List(Of String)
        Dim retVal As New List(Of String)

        ' A missing table gives an empty list rather than Nothing.
        If table Is Nothing Then
            Return retVal
        End If

        Dim tr As mshtml.IHTMLTableRow
        Dim td As mshtml.IHTMLTableCell

        For Each tr In table.rows
            For Each td In tr.cells
                Try
                    Dim htmlElement = TryCast(td, mshtml.IHTMLElement)

                    ' Cells that are not elements, that have no text, or whose trimmed text is
                    ' blank add nothing. The list therefore holds only meaningful values, in
                    ' row-then-cell order.
                    If htmlElement Is Nothing Then
                        Continue For
                    End If

                    If htmlElement IsNot Nothing AndAlso htmlElement.innerText IsNot Nothing Then
                        Dim cellValue = htmlElement.innerText.Trim()
                        If String.IsNullOrWhiteSpace(cellValue) Then
                            Continue For
                        End If

                        retVal.Add(cellValue)
                    End If
                Catch ex As Exception
                    ' A failure on one cell is logged and the loop moves on to the next cell.
                    EvtaTra.Utilities.Logger.LogDebug("Failed to get cell content", ex)

                End Try
            Next td
        Next tr

        Return retVal
    End Function

    ''' <summary>
    ''' Create a DMTable from a TextRangeCollection
    ''' Useful for example when a row or column is selected and we'd like to use it as a table
    ''' </summary>
    Public Function CreateDMTableFromTextRangeCollection(ByVal column As TextRangeCollection) As iDMTable

        ' Makes a table with one row per range and a single column. An empty collection asks for
        ' zero rows.
        Dim retVal = oDMLinkLib.iPublic.NewDMTable(column.Count, 1)

        Dim J = 0

        For Each t In column
            ' J is raised before use, so the first range goes to cell (1,1), matching the 1-based
            ' cell indexing.
            J += 1
            Dim cell = retVal.Cell(J, 1)
            cell.SetTextRangeWithScriptInfo(t)

            ' Each cell is formatted straight after its range is set.
            SetTableCellFormats(cell)
        Next t

        Return retVal

    End Function


End Module
