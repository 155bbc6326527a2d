' Places shapes one by one into cells of a PowerPoint table. PromptUserToConfigure validates its
' input and shows a modal configurator, which is given a callback that receives a Configuration.
' TryPerformOperation logs usage and wraps TryAlignShapes in one undo group. TryAlignShapes starts
' at the configured cell and moves down a column or across a row, optionally resizing each shape.
' Each shape is centred over its cell, and merged spans are skipped. CanFit lets callers check the
' table's capacity beforehand.
Imports DMLinkLib.LinkTools
Imports DMPresLinkPPT.ShapeTools
Imports EvtaTra.Models
Imports DMUtilities.ExtensionMethods
Imports DMUtilities.Models
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports DMPPTLib.DMPresLink

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToTable

    Public Module Operation

        Public Sub PromptUserToConfigure(numberOfShapes As Integer,
                                         availableTables() As PowerPoint.Table,
                                         acceptConfigurationCallback As Action(Of Configuration))
            ' At least one shape and at least one table are required; otherwise
            ' ArgumentOutOfRangeException names the bad argument.
            If numberOfShapes < 1 Then
                Throw New ArgumentOutOfRangeException(NameOf(numberOfShapes))
            End If
            If availableTables Is Nothing OrElse availableTables.Length < 1 Then
                Throw New ArgumentOutOfRangeException(NameOf(availableTables))
            End If
            Dim configuratorViewModel As New ConfiguratorViewModel(numberOfShapes, availableTables)
            ' The callback is handed to the view together with its view model.
            Dim view As New fConfiguratorView(configuratorViewModel, acceptConfigurationCallback)
            view.Show(FormShowConstants.Modal)
        End Sub

        Public Function TryPerformOperation(shapes() As PowerPoint.Shape,
                                      configuration As Configuration) As Boolean

            ' Usage is logged with the chosen shape order as its only value.
            EvtaTra.Utilities.Logger.LogUsage($"{NameOf(AlignShapesToTable)}", _
                     New String() {"orderBy"}, _
                     New String() {configuration.OrderShapesBy.ToString()})

            mDOM.oDMPPTLib.iPres.BeginUndo()
            ' TryAlignShapes catches its own exceptions, so EndUndo is always reached and the undo
            ' group is closed.
            Dim operationResult As Boolean = TryAlignShapes(shapes, configuration)
            mDOM.oDMPPTLib.iPres.EndUndo("Align Shapes To Table")

            Return operationResult
        End Function


        Friend Function TryAlignShapes(shapes() As PowerPoint.Shape, configuration As Configuration) As Boolean
            Try

                Dim currentRow = configuration.StartRow
                Dim currentColumn = configuration.StartColumn

                ' Any OrderBy value other than LeftToRightReadingOrder keeps the order the shapes
                ' were passed in.
                Dim shapesToAlign As PowerPoint.Shape() =
                    If(configuration.OrderShapesBy = ShapeToolsUtilities.OrderBy.LeftToRightReadingOrder, _
                           ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes(shapes), shapes)

                For Each shape In shapesToAlign
                    ' Table.Cell uses 1-based indices. Walking past the table's last row or column
                    ' throws; the catch then returns False, and shapes already moved stay moved
                    ' inside the undo group.
                    Dim currentCell = configuration.TargetTable.Cell(currentRow, currentColumn)
                    ' Resizing happens before centring, so the centre is computed from the shape's
                    ' final size.
                    If configuration.ResizeShape Then
                        ResizeShape(shape, currentCell.Shape)
                    End If
                    CenterShapeOverShape(shape, currentCell.Shape)

                    ' A merged cell advances the walk by its span in the current direction.
                    ' Example: in column mode, a cell at row 2 merged over 3 rows makes the next
                    ' row 5.
                    Dim numMergedCells As Integer = 1
                    If PowerPointTableFillingTemplateBuilder.IsCellMerged(configuration.TargetTable, currentRow,
                                                                          currentColumn) Then
                        numMergedCells =
                            PowerPointTableFillingTemplateBuilder.GetCountOfMergedCells(configuration.TargetTable,
                                                                                        currentRow, currentColumn,
                                                                                        configuration.AlignShapesInto)
                    End If

                    If (configuration.AlignShapesInto = AlignInto.Column) Then
                        currentRow = currentRow + numMergedCells

                    Else
                        currentColumn = currentColumn + numMergedCells
                    End If
                Next
                Return True

            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError("Error occured while performing AlignShapesToTable operation", ex)
                Return False
            End Try
        End Function

        Friend Sub CenterShapeOverShape(topShape As PowerPoint.Shape, bottomShape As PowerPoint.Shape)
            ' Example: a cell centre at x 200 and a shape 50 wide gives Left = 175. The vertical
            ' position is computed the same way.
            topShape.Left = CSng(bottomShape.GetShapeCenterXCoordinate()) - (topShape.Width / 2)
            topShape.Top = CSng(bottomShape.GetShapeCenterYCoordinate()) - (topShape.Height / 2)
            ' The shape is brought to the front so it sits above the table.
            topShape.ZOrder(MsoZOrderCmd.msoBringToFront)
        End Sub

        Private Sub ResizeShape(shape As PowerPoint.Shape, cellShape As PowerPoint.Shape)
            ' With a locked aspect ratio, the shape is fitted inside the cell on its limiting
            ' side, and PowerPoint scales the other side. Example: a 100×50 shape (ratio 2) in an
            ' 80×60 cell (ratio 1.33) gets width 80 and therefore height 40.
            If shape.LockAspectRatio = MsoTriState.msoTrue Then
                Dim shapeAspectRatio As Single =
                        shape.Width / shape.Height
                Dim cellShapeAspectRatio As Single = cellShape.Width / cellShape.Height
                If shapeAspectRatio > cellShapeAspectRatio Then
                    shape.Width = cellShape.Width
                Else
                    shape.Height = cellShape.Height
                End If
            Else
                ' An unlocked shape is stretched to exactly the cell's size, so its proportions
                ' can change.
                shape.Height = cellShape.Height
                shape.Width = cellShape.Width
            End If
        End Sub

        Public Class Configuration

            Public Property TargetTable As PowerPoint.Table

            Public Property AlignShapesInto As AlignInto

            Public Property OrderShapesBy As ShapeToolsUtilities.OrderBy

            ''' <summary> The index of the cell (row) on the table to start insertion. </summary>
            Public Property StartRow As Integer

            ''' <summary> The index of the cell (column) on the table to start insertion. </summary>
            Public Property StartColumn As Integer

            Public Property ResizeShape As Boolean

            ''' <summary>
            ''' CanFit is True when numberOfShapes is no more than the count
            ''' GetCountOfAvailableCells returns for the start cell and the fill direction.
            ''' </summary>
            Public Function CanFit(ByVal numberOfShapes As Integer) As Boolean
                Dim availableCellsExcludingStartCell As Integer = _
                    PowerPointTableFillingTemplateBuilder.GetCountOfAvailableCells(TargetTable, StartRow, StartColumn, AlignShapesInto)
                Return numberOfShapes <= availableCellsExcludingStartCell
            End Function

        End Class

    End Module

End Namespace
