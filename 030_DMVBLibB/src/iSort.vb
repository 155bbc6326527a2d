Option Explicit On

''' <summary>
''' Sorts of the library's arrays.
''' </summary>
Public Class iSort

    ''' <summary>
    ''' Sorts the rows of a two-dimensional array (first dimension) by their column vKeyColumn,
    ''' ascending, by binary insertion: rows with equal keys keep their order, so a second sort
    ''' by another column keeps the first within its groups.
    ''' </summary>
    Public Sub DMBinSort(ByRef vArray As Object, vKeyColumn As Integer)
        Dim rows As Object(,) = CType(vArray, Object(,))
        Dim first = rows.GetLowerBound(0), lastRow = rows.GetUpperBound(0)
        Dim lowCol = rows.GetLowerBound(1), highCol = rows.GetUpperBound(1)
        For i = first + 1 To lastRow
            Dim row(highCol - lowCol) As Object
            For c = lowCol To highCol
                row(c - lowCol) = rows(i, c)
            Next
            Dim key = row(vKeyColumn - lowCol)
            ' The first place whose key is greater than this row's.
            Dim low = first, high = i
            While low < high
                Dim middle = (low + high) \ 2
                If Comparer.Default.Compare(rows(middle, vKeyColumn), key) <= 0 Then low = middle + 1 Else high = middle
            End While
            For j = i To low + 1 Step -1
                For c = lowCol To highCol
                    rows(j, c) = rows(j - 1, c)
                Next
            Next
            For c = lowCol To highCol
                rows(low, c) = row(c - lowCol)
            Next
        Next
        vArray = rows
    End Sub
End Class
