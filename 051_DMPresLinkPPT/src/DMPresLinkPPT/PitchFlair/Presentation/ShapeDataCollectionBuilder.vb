' Flattens a PowerPoint shape range into an ordered ShapeData list. Build recurses into groups,
' expands tables into one entry per cell, and filters entries by the ShapeChoice flags. It then
' sorts the entries into column-by-column reading order and finally gathers each table's cells at
' its first cell's position. The list field is rebuilt on every Build and shared by both ordering
' steps, which must run in that order.
Imports DMPresLinkPPT.PitchFlair.Inputs
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models
Imports ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange

Namespace DMPresLinkPPT.PitchFlair.Presentation
    Friend Class ShapeDataCollectionBuilder

        Private _shapeChoice As ShapeChoice
        Private _shapeList As List(Of ShapeData)

        Public Sub New(ByVal choice As ShapeChoice)
            _shapeChoice = choice
        End Sub

        Public Function Build(ByVal shapeRange As ShapeRange) As List(Of ShapeData)
            ' The list is reset on each call, so a reused builder does not keep earlier results.
            _shapeList = New List(Of ShapeData)()

            For Each currentShape As Shape In shapeRange
                ProcessShape(currentShape)
            Next

            OrderByPosition()
            OrderByTable()

            Return _shapeList
        End Function

        Private Sub ProcessShape(ByVal shp As Shape)
            ' Groups are walked through 1-based GroupItems, so nested groups flatten out and the
            ' group itself gets no entry.
            If shp.Type = MsoShapeType.msoGroup Then
                For i As Integer = 1 To shp.GroupItems.Count
                    ProcessShape(shp.GroupItems(i))
                Next
            ElseIf shp.HasTable = MsoTriState.msoTrue Then
                For rowIndex = 1 To shp.Table.Rows.Count
                    For colIndex = 1 To shp.Table.Columns.Count
                        ' With MustBeSelected set, only selected cells pass; free-standing shapes
                        ' are not checked for selection here.
                        If Not _shapeChoice.MustBeSelected OrElse shp.Table.Cell(rowIndex, colIndex).Selected Then
                            Dim tableCellData = ShapeDataBuilder.FromShapeWithinTable(shp.Table.Cell(rowIndex, colIndex).Shape, shp, rowIndex, colIndex)
                            ' With MustHaveText set, cells whose Text is null or empty are
                            ' dropped.
                            If Not _shapeChoice.MustHaveText OrElse Not String.IsNullOrEmpty(tableCellData.Props("Text")) Then _shapeList.Add(tableCellData)
                        End If
                    Next
                Next
            Else
                Dim shapeItem As ShapeData = ShapeDataBuilder.FromShape(shp)
                If Not _shapeChoice.MustHaveText OrElse Not String.IsNullOrEmpty(shapeItem.Props("Text")) Then _shapeList.Add(shapeItem)
            End If
        End Sub

        ''' <summary>
        ''' Lefts within 20 points of a column's first (smallest) Left count as that column, which
        ''' then sorts top to bottom. For example, Left 100 and 115 compare by Top, while 100 and 125
        ''' compare by Left.
        ''' </summary>
        Private Const HorizontalTolerance As Integer = 20

        Private Sub OrderByPosition()
            Dim columnLeft As Double = Double.NegativeInfinity
            Dim columnLefts As New Dictionary(Of ShapeData, Double)
            ' Shapes are visited by ascending Left, and a new column starts only when Left exceeds
            ' the current column's start by more than the tolerance. For example, Lefts 100, 115
            ' and 130 give columns 100 and 130 rather than one column that keeps drifting.
            For Each item In _shapeList.OrderBy(Function(shape) Double.Parse(shape.Props("Left")))
                Dim left As Double = Double.Parse(item.Props("Left"))
                If left - columnLeft > HorizontalTolerance Then columnLeft = left
                columnLefts(item) = columnLeft
            Next
            ' Sorting by column start and then Top gives top-to-bottom order within each column,
            ' with columns ordered left to right.
            _shapeList = _shapeList.OrderBy(Function(item) columnLefts(item)).ThenBy(Function(item) Double.Parse(item.Props("Top"))).ToList()
        End Sub

        ''' <summary>
        ''' Keeps the positional order, but at the first cell met from each table it inserts all of
        ''' that table's cells in their current order and skips the rest. For example, A, T:1:1, B,
        ''' T:2:1 becomes A, T:1:1, T:2:1, B.
        ''' </summary>
        Public Sub OrderByTable()
            Dim missingTableShapesAtEnd As New List(Of ShapeData)()
            Dim addedTableIds As New HashSet(Of Integer)()
            Dim tableId As Integer = Nothing

            For Each item In _shapeList
                If TryGetTableId(item, tableId) Then
                    If Not addedTableIds.Contains(tableId) Then
                        missingTableShapesAtEnd.AddRange(GetTableShapes(tableId))
                        addedTableIds.Add(tableId)
                    End If
                Else
                    missingTableShapesAtEnd.Add(item)
                End If
            Next item

            _shapeList.Clear()
            _shapeList.AddRange(missingTableShapesAtEnd)
        End Sub

        Private Function TryGetTableId(ByVal item As ShapeData, ByRef tableId As Integer) As Boolean
            Dim idProp As String = item.Props("ID")
            tableId = -1

            ' Only cell IDs carry a colon, so the text before the first colon is the table's ID. A
            ' plain shape returns False with tableId set to -1.
            Dim separatorIndex = idProp.IndexOf(":"c)
            If separatorIndex < 0 Then Return False

            Dim holdingString = idProp.Substring(0, separatorIndex)
            tableId = Integer.Parse(holdingString)
            Return True
        End Function

        ''' <summary>
        ''' This is a linear scan of the current list, so grouping costs one pass per distinct
        ''' table.
        ''' </summary>
        Private Function GetTableShapes(ByVal tableId As Integer) As List(Of ShapeData)
            Dim res As New List(Of ShapeData)()
            Dim currentTableId = 0
            For Each item In _shapeList
                If TryGetTableId(item, currentTableId) AndAlso currentTableId = tableId Then res.Add(item)
            Next
            Return res
        End Function
    End Class
End Namespace
