'Wrapper for the native DM table object
Imports EvtaTra

Partial Public Class iDMTable
#Region "New vars"
    Dim gTableCellMatrix As Object
    Dim gRowCount As Integer
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns False when either count is below 1 or an error occurs. Errors are logged, not
    ''' raised.
    ''' </summary>
    Public Function Create(ByVal vRowCount As Integer, ByVal vColCount As Integer) As Boolean

        On Error GoTo ErrHandler

        ' When this returns early, gRowCount and the matrix keep whatever they held before.
        If vRowCount < 1 Or vColCount < 1 Then
            GoTo lExit
        End If

        gRowCount = vRowCount
        ' ReDim takes upper bounds, so indices run from 0 to vRowCount and 0 to vColCount. For
        ' example, Create(3, 2) allocates 4 x 3 slots.
        ReDim gTableCellMatrix(vRowCount, vColCount)
        Create = True

lExit:
        Exit Function
ErrHandler:
        Utilities.Logger.LogError(Err.Description)
        Resume lExit

    End Function

    ''' <summary>
    ''' Gets the list of row headers for a <see cref="iDMTable">Table</see> based 
    ''' on the <see cref="iDMTableCellTextRange.RowContext">RowContext</see> and 
    ''' <see cref="iDMTableCellTextRange.ColumnContext">ColumnContext</see> properties
    ''' of the table Cells' TextRanges
    ''' </summary>
    ''' <returns>The list of row headers if successful, or Nothing if an error occurs</returns>
    ''' <remarks>Works for both Excel and Word tables</remarks>
    Public Function GetRowHeadersFromTextRange() As String()
        Try
            Dim rowHeaders As New Dictionary(Of Integer, String)

            'find all the unique row contexts 
            For Each cell As iDMTableCell In Cells()
                If cell.HasTextRange Then
                    ' Keys are zero-based because RowIndex is one-based. Only the first cell seen
                    ' in each row sets that row's header.
                    If Not rowHeaders.ContainsKey(cell.RowIndex - 1) Then
                        rowHeaders(cell.RowIndex - 1) = cell.TextRange.RowContext
                    End If
                End If
            Next

            'put rowHeaders into an array
            Dim rowHeadersArray As String() = New String(Me.RowCount) {}

            ' The array has RowCount + 1 slots. Rows with no text range, and the last slot, stay
            ' Nothing. A RowIndex above RowCount + 1 throws and the method returns Nothing.
            For Each rowINdex As Integer In rowHeaders.Keys
                rowHeadersArray(rowINdex) = rowHeaders(rowINdex)
            Next

            'return the rowheaders
            Return rowHeadersArray
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Find any row and column header information for all cells in the table
    ''' </summary>
    ''' <param name="rowHeaders">list of row headers for table</param>
    ''' <param name="columnHeaders">list of column headers for table</param>
    ''' <remarks>Either or both parameters may be null, in which case 
    ''' the row or column header information will not be populated 
    ''' </remarks>
    Public Sub StoreCellContextInfo(ByVal rowHeaders As String(), ByVal columnHeaders As String())
        Try
            For Each cell As iDMTableCell In Cells()

                Dim rowHeader As String = ""
                Dim columnHeader As String = ""

                'get the row header if a row header list has been passed
                If rowHeaders IsNot Nothing Then
                    ' Both arrays are read by zero-based position. An array that is too short
                    ' throws here.
                    rowHeader = rowHeaders(cell.RowIndex - 1)
                End If

                'get the column header if a column header list has been passed
                If columnHeaders IsNot Nothing Then
                    columnHeader = columnHeaders(cell.ColIndex - 1)
                End If

                'set the cell's context
                cell.SetCellContext(rowHeader, columnHeader)
            Next
        Catch ex As Exception
            ' The first failure ends the loop. Cells already handled keep their new context, and
            ' the rest keep their old one.
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Private Utility Methods"
    Private Function Max(ByVal vNum1 As Integer, ByVal vNum2 As Integer) As Integer
        'simple function to return the higher of the 2 arguments
        If vNum1 > vNum2 Then
            Max = vNum1
        Else
            Max = vNum2
        End If
    End Function
#End Region


    ''' <summary>
    ''' The cell at a row and column (both from 1), made on first use; Nothing outside the table.
    ''' </summary>
    Public Property Cell(vRowIndex As Integer, vColIndex As Integer) As iDMTableCell
        Get
            If gTableCellMatrix Is Nothing OrElse vRowIndex < 1 OrElse vColIndex < 1 OrElse vRowIndex > UBound(gTableCellMatrix, 1) OrElse vColIndex > UBound(gTableCellMatrix, 2) Then Return Nothing
            Dim lCell = TryCast(gTableCellMatrix(vRowIndex, vColIndex), iDMTableCell)
            If lCell Is Nothing Then
                lCell = New iDMTableCell
                lCell.Place(Me, vRowIndex, vColIndex)
                gTableCellMatrix(vRowIndex, vColIndex) = lCell
            End If
            Return lCell
        End Get
        Set(value As iDMTableCell)
            If gTableCellMatrix Is Nothing OrElse vRowIndex < 1 OrElse vColIndex < 1 OrElse vRowIndex > UBound(gTableCellMatrix, 1) OrElse vColIndex > UBound(gTableCellMatrix, 2) Then Return
            If value IsNot Nothing Then value.Place(Me, vRowIndex, vColIndex)
            gTableCellMatrix(vRowIndex, vColIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' The first column (from 1) of a row that holds no cell and that no cell above or to the left
    ''' spans over; 0 when the row is full or outside the table.
    ''' </summary>
    Public Function ColIndexOfFirstBlankCellInRow(vRowIndex As Integer) As Integer
        If gTableCellMatrix Is Nothing OrElse vRowIndex < 1 OrElse vRowIndex > UBound(gTableCellMatrix, 1) Then Return 0
        For lCol = 1 To UBound(gTableCellMatrix, 2)
            Dim lTaken = False
            For lRow = 1 To vRowIndex
                For lLeft = 1 To lCol
                    Dim lCell = TryCast(gTableCellMatrix(lRow, lLeft), iDMTableCell)
                    If lCell IsNot Nothing AndAlso lRow + Math.Max(lCell.RowSpan, 1) > vRowIndex AndAlso lLeft + Math.Max(lCell.ColSpan, 1) > lCol Then lTaken = True
                Next
            Next
            If Not lTaken Then Return lCol
        Next
        Return 0
    End Function

    ''' <summary>Takes every cell out of the table; its size stays.</summary>
    Public Sub Clear()
        If gTableCellMatrix Is Nothing Then Return
        ReDim gTableCellMatrix(UBound(gTableCellMatrix, 1), UBound(gTableCellMatrix, 2))
    End Sub

    ''' <summary>Row headers from the cells' text ranges; no column headers.</summary>
    Public Sub StoreCellContextInfo()
        StoreCellContextInfo(GetRowHeadersFromTextRange(), Nothing)
    End Sub

    ''' <summary>
    ''' A cell holding only a currency sign is joined to the number on its right, one holding
    ''' only "%" or ")" to the number on its left; the sign's cell is left empty.
    ''' </summary>
    Public Sub ConsolidateFormatChars()
        If gTableCellMatrix Is Nothing Then Return
        For Each lCell In Cells()
            Dim lChar = Trim(lCell.Text)
            Dim lRow = lCell.RowIndex, lCol = lCell.ColIndex
            If lChar = "$" OrElse lChar = "€" OrElse lChar = "£" Then
                If lCol < UBound(gTableCellMatrix, 2) AndAlso IsCellNumeric(lRow, lCol + 1) Then
                    Cell(lRow, lCol + 1).Text = lChar & Trim(Cell(lRow, lCol + 1).Text)
                    lCell.Text = ""
                End If
            ElseIf lChar = "%" OrElse lChar = ")" Then
                If lCol > 1 AndAlso IsCellNumeric(lRow, lCol - 1) Then
                    Cell(lRow, lCol - 1).Text = Trim(Cell(lRow, lCol - 1).Text) & lChar
                    lCell.Text = ""
                End If
            End If
        Next
    End Sub

    Private Function IsCellNumeric(vRowIndex As Integer, vColIndex As Integer) As Boolean
        Dim lCell = TryCast(gTableCellMatrix(vRowIndex, vColIndex), iDMTableCell)
        Return lCell IsNot Nothing AndAlso IsNumeric(Replace(Replace(lCell.Text, "(", ""), ",", ""))
    End Function

    ''' <summary>Removes the rows whose cells are all empty; the rows below move up.</summary>
    Public Sub DeleteBlankRows()
        If gTableCellMatrix Is Nothing Then Return
        Dim lKeep = Enumerable.Range(1, UBound(gTableCellMatrix, 1)).Where(Function(r) Cells().Any(Function(c) c.RowIndex = r AndAlso Trim(c.Text) <> "")).ToList()
        Rebuild(lKeep, Enumerable.Range(1, UBound(gTableCellMatrix, 2)).ToList())
    End Sub

    ''' <summary>Removes the columns whose cells are all empty; the columns on the right move left.</summary>
    Public Sub DeleteBlankColumns()
        If gTableCellMatrix Is Nothing Then Return
        Dim lKeep = Enumerable.Range(1, UBound(gTableCellMatrix, 2)).Where(Function(col) Cells().Any(Function(c) c.ColIndex = col AndAlso Trim(c.Text) <> "")).ToList()
        Rebuild(Enumerable.Range(1, UBound(gTableCellMatrix, 1)).ToList(), lKeep)
    End Sub

    Private Sub Rebuild(vRows As List(Of Integer), vCols As List(Of Integer))
        Dim lOld = gTableCellMatrix
        Dim lNew(vRows.Count, vCols.Count) As Object
        For r As Integer = 1 To vRows.Count
            For c As Integer = 1 To vCols.Count
                Dim lCell = TryCast(lOld(vRows(r - 1), vCols(c - 1)), iDMTableCell)
                If lCell IsNot Nothing Then lCell.Place(Me, r, c) : lNew(r, c) = lCell
            Next
        Next
        gTableCellMatrix = lNew
        gRowCount = vRows.Count
    End Sub

    Public ReadOnly Property RowCount As Integer
        Get
            Return gRowCount
        End Get
    End Property

    ''' <summary>
    ''' The table's cells, row by row.
    ''' </summary>
    Public Function Cells() As IEnumerable(Of iDMTableCell)
        Dim result As New List(Of iDMTableCell)
        If gTableCellMatrix Is Nothing Then Return result
        For row As Integer = 0 To UBound(gTableCellMatrix, 1)
            For col As Integer = 0 To UBound(gTableCellMatrix, 2)
                Dim cell = TryCast(gTableCellMatrix(row, col), iDMTableCell)
                If cell IsNot Nothing Then result.Add(cell)
            Next
        Next
        Return result
    End Function

    ''' <summary>The table's cell texts as one array (rows and columns from 1), as the target application takes it.</summary>
    Public Function GetVar() As Object
        If gTableCellMatrix Is Nothing Then Return Nothing
        Dim lVar(UBound(gTableCellMatrix, 1), UBound(gTableCellMatrix, 2)) As Object
        For Each lCell In Cells()
            lVar(lCell.RowIndex, lCell.ColIndex) = lCell.Text
        Next
        Return lVar
    End Function

    ''' <summary>A header's text as a context: line breaks and runs of spaces made single spaces, trimmed.</summary>
    Public Shared Function CleanStringForContext(ByVal vText As String) As String
        If vText Is Nothing Then Return ""
        Return Trim(System.Text.RegularExpressions.Regex.Replace(vText, "[\s\u00A0]+", " "))
    End Function
End Class
