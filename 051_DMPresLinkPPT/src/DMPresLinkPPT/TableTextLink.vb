' Links text to one cell of a PowerPoint table, kept in _cellShape. The class reads that cell's
' text range and decides whether the current selection lies in the linked text. It tells other
' links on the same cell apart from itself, and it picks a cell either from row and column indexes
' in SrcLM or from the table's selected cells. Failures are logged and reported as Nothing or
' False.
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop.PowerPoint
Imports DMLinkLib

Namespace DMPresLinkPPT
Friend Class TableTextLink
    Inherits cTextLink
    Private _cellShape As CellShape

    ''' <summary>
    ''' Any failure, including _cellShape being Nothing, is caught and gives Nothing, which
    ''' IsTextRangeInTextShape treats as no match.
    ''' </summary>
    Public Overrides Function GetShapeTextRange() As TextRange
        Try
            Return _cellShape.Shape.TextFrame.TextRange
        Catch ex As Exception
            Logger.LogError("Failed to retrieve the cell Shape's TextRange.")
            Return Nothing
        End Try
    End Function



    Public Overrides Function IsSelected() As Boolean
        Dim selectedCell As Shape = mDOM.HostApp.ActiveWindow.Selection.ShapeRange(1)
        ' The first selected shape must be this link's own Shape, compared by reference; any other
        ' shape ends the check.
        If selectedCell IsNot Shape Then
            Return False
        End If

        ' When several cells are selected, this cell only has to be among them, with no text
        ' check. A single selected cell must equal this cell and then goes on to the text-range
        ' test below.
        Dim selectedCells As List(Of CellShape) = GetSelectedCells(selectedCell)
        If selectedCells Is Nothing OrElse selectedCells.Count = 0 Then
            Return False
        ElseIf selectedCells.Count > 1 Then
            Return selectedCells.Contains(_cellShape)
        ElseIf Not selectedCells.First.Equals(_cellShape) Then
            Return False
        End If

        Dim textRange = mDOM.HostApp.ActiveWindow.Selection.TextRange
        If textRange Is Nothing Then
            Logger.LogError("There is no TextRange in the selection")
            Return False
        End If

        Return IsTextRangeInLinkedText(textRange)
    End Function

    Protected Overrides Function ShouldConvertToTextShape() As Boolean
        If Shape Is Nothing Then
            Logger.LogDebug("Shape is Nothing. Converting to text shape.")
            Return True
        End If

        If _cellShape Is Nothing Then
            Logger.LogDebug("_cellShape is Nothing. Converting to text shape.")
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Only a different TableTextLink on an equal cell qualifies. If the other link's _cellShape is
    ''' Nothing, the Equals call throws and the Catch returns False.
    ''' </summary>
    Protected Overrides Function ShouldAdjustInstance(ByVal shapeOrTextLink As Object) As Boolean
        If shapeOrTextLink Is Me Then
            Return False
        End If

        Try
            Dim tableTextLink As TableTextLink = TryCast(shapeOrTextLink, TableTextLink)
            Return Not tableTextLink Is Nothing AndAlso tableTextLink._cellShape.Equals(Me._cellShape)
        Catch ex As Exception
            Logger.LogError(ex.Message)
            Return False
        End Try
    End Function


    Protected Overrides Function IsTextRangeInTextShape(ByVal newTextRange As TextRange) As Boolean
        If newTextRange Is Nothing Then
            Logger.LogError("newTextRange is Nothing")
            Return False
        End If

        Dim shapeTextRange As TextRange = GetShapeTextRange()
        If shapeTextRange Is Nothing Then
            Return False
        End If

        ' Tests only the top-left corner of the new range against the cell text's bounds, edges
        ' included. Example: with cell text at top 100, height 50, left 20 and width 200, a range
        ' at top 120, left 40 passes; one at top 160 fails.
        Return newTextRange.BoundTop >= shapeTextRange.BoundTop AndAlso _
               newTextRange.BoundTop <= shapeTextRange.BoundTop + shapeTextRange.BoundHeight AndAlso _
               newTextRange.BoundLeft >= shapeTextRange.BoundLeft AndAlso _
               newTextRange.BoundLeft <= shapeTextRange.BoundLeft + shapeTextRange.BoundWidth
    End Function

    Private Function GetLinkedTextCellShape() As CellShape
        Try
            Dim rowIndex As Integer = SrcLM.TableRowIndex
            Dim columnIndex As Integer = SrcLM.TableColIndex

            ' PowerPoint numbers table rows and columns from 1, so 0 in either index means no
            ' stored cell, and the cell is taken from the table's selection instead.
            If rowIndex <> 0 AndAlso columnIndex <> 0 Then
                Return New CellShape(Shape, rowIndex, columnIndex)
            End If

            Dim selectedCells As List(Of CellShape) = GetSelectedCells(Shape)
            If selectedCells Is Nothing Then
                Return Nothing
            ElseIf selectedCells.Count = 1 Then
                Return selectedCells.First
            ElseIf selectedCells.Count > 1 Then
                Return HandleMultipleCellSelection(selectedCells)
            End If
        Catch
            Logger.LogError("Failed to get the cell with the linked text")
        End Try

        Return Nothing
    End Function


    Private Function HandleMultipleCellSelection(selectedCells As List(Of CellShape)) As CellShape
        Try
            ' The text range is read only as a probe. If reading it throws, LocateResult records
            ' an invalid export into multiple cells and Nothing is returned; otherwise the first
            ' selected cell is used.
            Dim textRange As TextRange = mDOM.HostApp.ActiveWindow.Selection.TextRange
            Return selectedCells.First
        Catch ex As Exception

            SrcLM.LocateResult = mDOM.oDMVBLib.iConst2.dmLocateInvalidExportAsTextIntoMultipleCells
            Logger.LogDebug("Multiple cells are selected in PPT table for Preslinking.")
            Return Nothing
        End Try
    End Function

    Private Function GetSelectedCells(selectedTable As Shape) As List(Of CellShape)
        Dim selectedCells As List(Of CellShape) = New List(Of CellShape)
        Try

            With selectedTable.Table
                ' Scans every row and column, so cells come back in row-major order: with (2,3)
                ' and (3,1) selected, First is (2,3). No selection gives an empty list, and a
                ' shape without a table throws and gives Nothing.
                For rowIndex As Integer = 1 To .Rows.Count
                    For columnIndex As Integer = 1 To .Columns.Count
                        If .Cell(rowIndex, columnIndex).Selected Then
                            Dim cell As CellShape = New CellShape(selectedTable, rowIndex, columnIndex)
                            selectedCells.Add(cell)
                        End If
                    Next
                Next
            End With
            Return selectedCells
        Catch
            Logger.LogError("Failed to retrieve the selected cells in this table")
            Return Nothing
        End Try
    End Function

End Class
End Namespace
