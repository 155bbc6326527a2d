' Lays the selected PowerPoint shapes out as an evenly spaced grid of rows or columns inside the
' model's grid rectangle, then groups the result. FormatShapesIntoGrid orders the shapes and takes
' apart any group this module tagged earlier, recording its nesting as a PowerPointShapeNode tree.
' It then resizes the loose shapes and hands them to a RowAligner or ColumnAligner. The aligner
' cuts the list into consecutive vectors with VectorsOfShapes, aligns and distributes each vector
' between one pair of ninja lines, and temporarily groups it. It then distributes the vectors
' between the other pair and, when the split is even, lines up same-position shapes across
' vectors. Most steps act through the active window's selection, so each step clears and rebuilds
' it, and the shapes must be selectable in the active window.
Imports System.Reflection
Imports DMLinkLib_NET.PowerPoint
Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports mDOM = DMPresLinkPPT_NET.MSOBridge.PowerPointObjectModelBridge
Imports ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange

Namespace DMPresLinkPPT.ShapeTools.AutoFormatShapesToGrid
Friend Module GridShapeAlignment

    ''' <summary>
    ''' Every exception in the sequence is logged and swallowed, so the caller gets no signal of
    ''' failure, and changes already made to the slide are not rolled back.
    ''' </summary>
    Friend Sub FormatShapesIntoGrid(currentSlide As Slide,
                                    selectedShapes As Shape(),
                                    model As Model)

        Try
            ' Order decides which shapes share a vector, because VectorsOfShapes cuts the list
            ' into consecutive runs.
            Dim sortedSelectedShapes = SortShapeByModel(selectedShapes, model)
            ' Filled as a side effect of the next call with one node per selected shape, in sorted
            ' order; it is read again only after alignment.
            Dim originalShapesToRegroup As New List(Of PowerPointShapeNode)
            Dim shapesToAlign =
                UngroupRalromexAlignedGroupsForAlignment(currentSlide, sortedSelectedShapes, originalShapesToRegroup)

            ' Runs on the flattened list, so shapes that came out of an earlier grid are resized
            ' one by one rather than as a group.
            GridShapeResizer.ResizeShapesToFitInGrid(model, shapesToAlign)

            ' Using guarantees the aligner, and with it both sets of ninja lines, is disposed even
            ' when alignment throws.
            Using shapeAligner = GridShapeAlignment.ShapeAligner.GetShapeAligner(model, shapesToAlign, currentSlide)
                shapeAligner.AlignShapesIntoVectors()
            End Using

            ' The recorded nodes are turned back into shapes with GetShape, in selection order,
            ' and all of them are grouped into one shape.
            Dim groupedShape = GroupSelectedShapes(GetOriginalSelectedShapesRegrouped(originalShapesToRegroup))
            groupedShape.ZOrder(MsoZOrderCmd.msoBringToFront)
            ' A non-empty DMAlignedGridShape tag is what UngroupRalromexAlignedGroupsForAlignment
            ' checks to recognise a grid made here.
            groupedShape.Tags.Add("DMAlignedGridShape", WriteXML("Shape Tools", Assembly.GetExecutingAssembly().GetName().Version.ToString()))
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a new ordering for the two known OrderBy values; any other value returns the
    ''' caller's array unchanged.
    ''' </summary>
    Private Function SortShapeByModel(selectedShapes As Shape(), model As Model) As Shape()
        Select Case model.OrderShapesBy
            Case ShapeToolsUtilities.OrderBy.LeftToRightReadingOrder
                Return ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes(selectedShapes)
            Case ShapeToolsUtilities.OrderBy.NameAlphabetically
                Return ShapeToolsUtilities.GetAlphabeticalReadingOrderOfShapes(selectedShapes)
            Case Else
                Return selectedShapes
        End Select
    End Function

    ''' <summary>
    ''' Flattens the selection. Tagged grid groups are ungrouped recursively, and their leaf shapes
    ''' are added in left-to-right reading order whatever model.OrderShapesBy says. Every other
    ''' shape, including an untagged group, passes through whole. Each selected shape adds exactly
    ''' one node to originalShapesToRegroup, so that list stays parallel to the selection.
    ''' </summary>
    Private Function UngroupRalromexAlignedGroupsForAlignment(currentSlide As Slide,
                                                               selectedShapes As Shape(),
                                                               originalShapesToRegroup As List(Of PowerPointShapeNode)) As List(Of Shape)

        Try
            Dim allShapesToFormat As New List(Of Shape)

            For Each shape As Shape In selectedShapes

                ' The tag test leaves ordinary user groups intact; only groups tagged by
                ' FormatShapesIntoGrid are taken apart.
                If shape.Type = MsoShapeType.msoGroup AndAlso shape.Tags("DMAlignedGridShape") <> String.Empty Then

                    Dim shapesInGroup As New List(Of Shape)

                    Dim groupShape As PowerPointShapeNode = UngroupShapesInGroup(shape,
                                                                                 currentSlide,
                                                                                 shapesInGroup)

                    ' A tagged group's leaves are sorted as one block, so they stay next to each
                    ' other in the list and land in the same or neighbouring vectors.
                    For Each shapeToAdd In ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes(shapesInGroup)
                        allShapesToFormat.Add(shapeToAdd)
                    Next

                    originalShapesToRegroup.Add(groupShape)
                Else
                    allShapesToFormat.Add(shape)
                    originalShapesToRegroup.Add(New LeafShapeNode(shape))
                End If

            Next

            Return allShapesToFormat

        Catch ex As Exception
            ' The original exception is only logged and callers see a generic message;
            ' FormatShapesIntoGrid then logs this one too and stops, with the groups ungrouped so
            ' far left ungrouped.
            Logger.LogError(ex)
            Throw New Exception("Failed to ungroup DM-aligned group shapes and get shapes to use for alignment")
        End Try

    End Function

    ''' <summary>
    ''' Returns a GroupShapeNode mirroring the group's structure: tagged inner groups become nested
    ''' GroupShapeNodes through recursion, and anything else becomes a LeafShapeNode. shapesInGroup
    ''' is shared by every recursion level and collects only leaves, in the order the ungrouped
    ''' ranges list them.
    ''' </summary>
    Private Function UngroupShapesInGroup(groupShape As Shape,
                                          currentSlide As Slide,
                                          shapesInGroup As List(Of Shape)) As PowerPointShapeNode

        Dim ungroupedShapeRange As ShapeRange = UngroupShape(groupShape, currentSlide)
        Dim newGroupShape As New GroupShapeNode

        For Each ungroupedShape As Shape In ungroupedShapeRange

            If ungroupedShape.Type = MsoShapeType.msoGroup AndAlso ungroupedShape.Tags("DMAlignedGridShape") <> String.Empty Then
                Dim nestedGroup As PowerPointShapeNode = UngroupShapesInGroup(ungroupedShape,
                                                                              currentSlide, shapesInGroup)

                newGroupShape.AddNestedShapeNode(nestedGroup)
            Else
                shapesInGroup.Add(ungroupedShape)
                newGroupShape.AddNestedShapeNode(New LeafShapeNode(ungroupedShape))
            End If
        Next
        Return newGroupShape
    End Function

    ''' <summary>
    ''' Keeps the order of originalShapesToRegroup and calls GetShape once per node, so a node for a
    ''' tagged group yields a single shape here.
    ''' </summary>
    Private Function GetOriginalSelectedShapesRegrouped(originalShapesToRegroup As List(Of PowerPointShapeNode)) As List(Of Shape)
        Dim origShapesToGroup As New List(Of Shape)

        For Each origShapeToGroup In originalShapesToRegroup
            origShapesToGroup.Add(origShapeToGroup.GetShape())
        Next

        Return origShapesToGroup

    End Function

    ''' <summary>
    ''' Groups through the window selection: clear it, add each shape with msoFalse so earlier picks
    ''' stay selected, then group whatever is selected.
    ''' </summary>
    Private Function GroupSelectedShapes(selectedShapes As List(Of Shape)) As Shape
        mDOM.HostApp.ActiveWindow.Selection.Unselect()
        For Each shape In selectedShapes
            shape.Select(MsoTriState.msoFalse)
        Next
        Return mDOM.HostApp.ActiveWindow.Selection.ShapeRange.Group()
    End Function

    ''' <summary>
    ''' If ungrouping through the given reference throws, the fallback looks the shape up again
    ''' through the slide's Shapes.Range, using its ZOrderPosition as the index, and ungroups that
    ''' instead.
    ''' </summary>
    Private Function UngroupShape(shape As Shape, currentSlide As Slide) As ShapeRange
        Try
            Return shape.Ungroup()
        Catch ex As Exception
            Try
                Dim shapeIndex As Integer = shape.ZOrderPosition
                Return currentSlide.Shapes.Range(shapeIndex).Ungroup()
            Catch exTwo As Exception
                ' Only the second exception is logged; the first one is discarded.
                Logger.LogError(exTwo)
                Throw New Exception("Failed to ungroup specified shape")
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the value stored in the DMAlignedGridShape tag from an iXML header holding the
    ''' product name, the executing assembly's version and a fixed identifier. The header is read
    ''' out with XML(False), ClearAll runs after the string is taken, and the iDMState instance
    ''' lives for the whole call.
    ''' </summary>
    Private Function WriteXML(ByVal productName As String, ByVal productVersion As String) As String
        Using New iDMState
            Dim objXML As New iXML
            objXML.DMHeader(productName, productVersion, "C591227E-C126-49DE-B816-0EB840665770")
            Dim strReturn = objXML.XML(False)
            objXML.ClearAll()
            Return strReturn
        End Using
    End Function

    ''' <summary>
    ''' numberOfRowsOrColumns is the number of runs to yield, and count \ numberOfRowsOrColumns is
    ''' the base run length. The first count Mod numberOfRowsOrColumns runs each get one extra
    ''' shape. Example: 7 shapes in 3 rows gives base 2 and remainder 1, so runs of 3, 2, 2. With
    ''' fewer shapes than runs, 2 shapes in 3 rows gives base 0 and two runs of one shape. A value
    ''' of zero throws DivideByZeroException.
    ''' </summary>
    Friend Iterator Function VectorsOfShapes(shapesToAlign As List(Of Shape), numberOfRowsOrColumns As Integer) As IEnumerable(Of List(Of Shape))
        Dim numberOfVectors = shapesToAlign.Count \ numberOfRowsOrColumns
        Dim shapesUnoccupyingVector = shapesToAlign.Count Mod numberOfRowsOrColumns
        Dim startIndex = 0

        While startIndex < shapesToAlign.Count

            Dim currentVectorCount = numberOfVectors

            If shapesUnoccupyingVector <> 0 Then
                ' Shape to align are not an even number of rows or columns by
                ' distributing the shapes in vectors we can end up with
                ' a little extra space at the bottom of the UI or far right of the UI
                ' which looks disheveled.. so we will not put any extra shapes at the bottom
                ' or right. Instead they will be put right above or to the left of the last 
                ' row or column of shapes. This way, shapes are evenly spaced out between the gaps of rows/columns
                currentVectorCount += 1
                ' Each of the first remainder runs takes one extra shape, so the later runs get
                ' the base length and the runs always add up to Count.
                shapesUnoccupyingVector -= 1
            End If

            Yield shapesToAlign.GetRange(startIndex, currentVectorCount)

            startIndex += currentVectorCount

        End While

    End Function

    ''' <summary>
    ''' The base class fixes the order of the steps and the subclass decides which axis each
    ''' abstract step works on. Pass one lays out each vector along its own axis. Pass two places
    ''' the vectors against each other. An optional third pass lines up same-position shapes across
    ''' vectors.
    ''' </summary>
    Private MustInherit Class ShapeAligner
        Implements IDisposable

        ''' <summary>
        ''' Stands for one vector in the second pass: the group made from a multi-shape vector, or
        ''' the lone shape itself. WereShapesGrouped marks which ones must be ungrouped afterwards.
        ''' </summary>
        Private Class AlignmentVector
            Public Sub New(vectorShape As Shape, wereShapesGrouped As Boolean)
                _Shape = vectorShape
                _WereShapesGrouped = wereShapesGrouped
            End Sub

            Public ReadOnly Property Shape As Shape

            Public ReadOnly Property WereShapesGrouped As Boolean

        End Class


        Private ReadOnly _numberOfRowsOrColumns As Integer
        Private ReadOnly _shapesToAlign As List(Of Shape)
        Private ReadOnly _shouldAlignVectorsWithEachOther As Boolean

        ''' <summary>
        ''' The horizontal lines are built from the grid's top and bottom edges and the vertical
        ''' ones from its left and right edges; the subclasses choose which pair each step uses.
        ''' </summary>
        Protected HorizontalNinjaLines As HorizontalNinjaLines
        Protected VerticalNinjaLines As VerticalNinjaLines

        Private _haveDisposed As Boolean

        Protected Sub New(model As Model,
                          shapesToAlign As List(Of Shape),
                          currentSlide As Slide)

            _numberOfRowsOrColumns = model.NumberOfRowsOrColumns
            _shapesToAlign = shapesToAlign
            ' The third pass needs a rectangular grid: no remainder, more than one shape per
            ' vector and more than one vector. Example: 6 shapes in 3 rows gives 2 per row and
            ' enables it, while 7 shapes or 3 shapes in 3 rows do not. A zero
            ' NumberOfRowsOrColumns throws DivideByZeroException here.
            Dim numOfVectors = shapesToAlign.Count \ model.NumberOfRowsOrColumns
            Dim remainderShapes = shapesToAlign.Count Mod model.NumberOfRowsOrColumns
            ' perpendicular alignment is fun to say out loud
            ' Horizontally is perpendicular to Vertical lines
            _shouldAlignVectorsWithEachOther = (remainderShapes = 0 AndAlso
                                                numOfVectors > 1 AndAlso
                                                model.NumberOfRowsOrColumns > 1)

            ' The far edges are derived as top plus height and left plus width.
            Dim gridBottom As Single = model.GridTop + model.GridHeight
            Dim gridRight As Single = model.GridLeft + model.GridWidth
            HorizontalNinjaLines = New HorizontalNinjaLines(model.GridTop, gridBottom, currentSlide)
            VerticalNinjaLines = New VerticalNinjaLines(model.GridLeft, gridRight, currentSlide)
        End Sub

        Protected MustOverride Sub MoveShapeInsideFirstPairOfNinjaLines(shape As Shape)

        Protected MustOverride Sub MaintainAlignmentOrderWithinCurrentVector(shapesInCurrentVector As ShapeRange)

        Protected MustOverride Sub DistributeSelectedShapesInCurrentVector()

        Protected MustOverride Sub AlignShapesInsideVector(shapesInCurrentVector As ShapeRange)

        Protected MustOverride Sub MoveShapeInsideSecondPairOfNinjaLines(shape As Shape)

        Protected MustOverride Sub MaintainAlignmentOrderOfVectors(shapeRange As ShapeRange)

        Protected MustOverride Sub DistributeVectorsInGrid()

        Protected MustOverride Sub AlignSameIndexedShapeInEachVector(nthShapeInEachVector As ShapeRange)

        Protected MustOverride Sub DistributePerpendicularVectorsInGrid()


        ''' <summary>
        ''' Rows gets a RowAligner; any other AlignInto value falls back to ColumnAligner.
        ''' </summary>
        Friend Shared Function GetShapeAligner(model As Model,
                                               shapesToAlign As List(Of Shape),
                                               currentSlide As Slide) As ShapeAligner

            Dim shapeAligner As ShapeAligner
            Select Case model.AlignShapesInto
                Case Model.AlignInto.Rows
                    shapeAligner = New RowAligner(model, shapesToAlign, currentSlide)
                Case Else
                    shapeAligner = New ColumnAligner(model, shapesToAlign, currentSlide)
            End Select

            Return shapeAligner

        End Function

        ''' <summary>
        ''' Each vector is aligned and distributed while its shapes are still separate. It is then
        ''' grouped so the second pass moves it as one shape, and only after that are the temporary
        ''' groups removed.
        ''' </summary>
        Friend Sub AlignShapesIntoVectors()

            Dim alignedVectors As New List(Of AlignmentVector)(_numberOfRowsOrColumns)

            For Each vectorOfShapes In VectorsOfShapes(_shapesToAlign, _numberOfRowsOrColumns)

                ' The selection is rebuilt for each vector; msoFalse adds to it, so after the loop
                ' it holds exactly this vector's shapes.
                mDOM.HostApp.ActiveWindow.Selection.Unselect()

                For Each shape In vectorOfShapes
                    shape.Select(MsoTriState.msoFalse)
                    MoveShapeInsideFirstPairOfNinjaLines(shape)
                Next

                ' The distribute step receives no shapes, so this vector's selection must be in
                ' place before it; the same range is reselected with msoTrue afterwards.
                Dim shapesInCurrentVector = mDOM.HostApp.ActiveWindow.Selection.ShapeRange

                ' A lone shape skips this alignment; GetAlignmentVector makes the same count
                ' check.
                If shapesInCurrentVector.Count > 1 Then
                    MaintainAlignmentOrderWithinCurrentVector(shapesInCurrentVector)
                End If

                DistributeSelectedShapesInCurrentVector()
                shapesInCurrentVector.Select(MsoTriState.msoTrue)

                alignedVectors.Add(GetAlignmentVector(shapesInCurrentVector))

            Next

            ' Second pass: the selection ends up holding one shape per vector, in the order
            ' VectorsOfShapes yielded them.
            mDOM.HostApp.ActiveWindow.Selection.Unselect()

            For Each vector In alignedVectors
                vector.Shape.Select(MsoTriState.msoFalse)
                MoveShapeInsideSecondPairOfNinjaLines(vector.Shape)
            Next

            If alignedVectors.Count > 1 Then
                MaintainAlignmentOrderOfVectors(mDOM.HostApp.ActiveWindow.Selection.ShapeRange)
            End If

            DistributeVectorsInGrid()

            ' we've used group shapes as places to be able
            ' to fit shapes together if they correspond to a particular
            ' vector other than a single shape in a grid
            ' for this reason, we need to ungroup these shapes. They are now inside
            ' a larger group or vector shape. Ungrouping them will 
            ' make the shapes selected, but this would not matter because the 
            ' vector as a shape is inside another group at this point
            For Each vector In alignedVectors
                ' Only the temporary groups made by GetAlignmentVector are ungrouped; single-shape
                ' vectors were never grouped.
                If vector.WereShapesGrouped Then
                    vector.Shape.Ungroup()
                End If
            Next

            ' Runs after the vector groups are removed, because it groups the same shapes again
            ' along the other axis.
            If _shouldAlignVectorsWithEachOther Then
                AlignVectorsWithEachOther()
            End If

        End Sub


        ''' <summary>
        ''' For a multi-shape vector, aligns its shapes across the vector's axis and groups them, so
        ''' the group stands for the vector. A one-shape vector uses that shape through the range's
        ''' 1-based index.
        ''' </summary>
        Private Function GetAlignmentVector(shapesInCurrentVector As ShapeRange) As AlignmentVector

            Dim alignmentVector As AlignmentVector

            If shapesInCurrentVector.Count > 1 Then
                AlignShapesInsideVector(shapesInCurrentVector)
                Dim newVector = shapesInCurrentVector.Group()
                alignmentVector = New AlignmentVector(newVector, wereShapesGrouped:=True)
            Else
                alignmentVector = New AlignmentVector(shapesInCurrentVector(1), wereShapesGrouped:=False)
            End If

            Return alignmentVector

        End Function


        ''' <summary>
        ''' Pass three, run only for rectangular grids. perpendicularVectorCount is the number of
        ''' shapes per vector, so the inner loop steps by it to pick the k-th shape of every vector.
        ''' Example: 6 shapes in 3 rows gives rows 0,1 and 2,3 and 4,5. Then k=1 selects 0, 2, 4,
        ''' and k=2 selects 1, 3, 5. Each set is aligned and grouped, and the groups are distributed
        ''' together.
        ''' </summary>
        Private Sub AlignVectorsWithEachOther()

            ' Now align any vectors that need alignment with each other
            Dim perpendicularVectorCount = _shapesToAlign.Count \ _numberOfRowsOrColumns
            Dim perpendicularVectors As New List(Of Shape)(perpendicularVectorCount)

            For k = 1 To perpendicularVectorCount

                mDOM.HostApp.ActiveWindow.Selection.Unselect()
                ' select column/row of shapes already grouped
                For j = k - 1 To _shapesToAlign.Count - 1 Step perpendicularVectorCount
                    _shapesToAlign.Item(j).Select(MsoTriState.msoFalse)
                Next

                Dim shapeRange = mDOM.HostApp.ActiveWindow.Selection.ShapeRange

                AlignSameIndexedShapeInEachVector(shapeRange)

                ' this is a vector of shapes to be resized together
                Dim perpendicularVector = shapeRange.Group()
                perpendicularVectors.Add(perpendicularVector)

            Next


            ' These vectors to align with each other have been
            ' grouped and should not be regrouped with the other shapes
            ' ungroup at the end doesn't matter because the perpendicular vector
            ' shape is probably already grouped, containing the other shapes
            mDOM.HostApp.ActiveWindow.Selection.Unselect()
            For Each verticalVector In perpendicularVectors
                verticalVector.Select(MsoTriState.msoFalse)
            Next

            DistributePerpendicularVectorsInGrid()

            ' Ungroup on the selected range removes all the perpendicular groups in one call.
            mDOM.HostApp.ActiveWindow.Selection.ShapeRange.Ungroup()

        End Sub

        ''' <summary>
        ''' Guarded by _haveDisposed, so repeated calls do nothing; the null-conditional calls also
        ''' cover lines that are already cleared.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

            If Not _haveDisposed Then
                HorizontalNinjaLines?.Dispose()
                HorizontalNinjaLines = Nothing
                VerticalNinjaLines?.Dispose()
                VerticalNinjaLines = Nothing

                _haveDisposed = True
            End If

        End Sub
    End Class


    ''' <summary>
    ''' Inside a row, shapes are placed between the vertical lines, aligned on centres, distributed,
    ''' then aligned on middles before grouping. The rows go between the horizontal lines, and
    ''' same-indexed shapes across rows are aligned on centres, with their groups distributed
    ''' between the vertical lines.
    ''' </summary>
    Private Class RowAligner
        Inherits ShapeAligner

        Public Sub New(model As Model,
                       shapesToAlign As List(Of Shape),
                       currentSlide As Slide)

            MyBase.New(model, shapesToAlign, currentSlide)

        End Sub

        Protected Overrides Sub MoveShapeInsideFirstPairOfNinjaLines(shape As Shape)
            VerticalNinjaLines.MoveShapeInsideNinjaLines(shape)
        End Sub

        Protected Overrides Sub MaintainAlignmentOrderWithinCurrentVector(shapesInCurrentVector As ShapeRange)
            shapesInCurrentVector.Align(MsoAlignCmd.msoAlignCenters)
        End Sub

        Protected Overrides Sub DistributeSelectedShapesInCurrentVector()
            VerticalNinjaLines.DistributeSelectedShapesInNinjaLines()
        End Sub

        Protected Overrides Sub AlignShapesInsideVector(shapesInCurrentVector As ShapeRange)
            shapesInCurrentVector.Align(MsoAlignCmd.msoAlignMiddles)
        End Sub

        Protected Overrides Sub MoveShapeInsideSecondPairOfNinjaLines(shape As Shape)
            HorizontalNinjaLines.MoveShapeInsideNinjaLines(shape)
        End Sub

        Protected Overrides Sub MaintainAlignmentOrderOfVectors(shapeRange As ShapeRange)
            shapeRange.Align(MsoAlignCmd.msoAlignMiddles)
        End Sub

        Protected Overrides Sub DistributeVectorsInGrid()
            HorizontalNinjaLines.DistributeSelectedShapesInNinjaLines()
        End Sub

        Protected Overrides Sub AlignSameIndexedShapeInEachVector(nthShapeInEachVector As ShapeRange)
            nthShapeInEachVector.Align(MsoAlignCmd.msoAlignCenters)
        End Sub

        Protected Overrides Sub DistributePerpendicularVectorsInGrid()
            VerticalNinjaLines.DistributeSelectedShapesInNinjaLines()
        End Sub
    End Class

    ''' <summary>
    ''' Mirror of RowAligner with the axes swapped: each step that uses vertical lines or centres
    ''' there uses horizontal lines or middles here, and the reverse.
    ''' </summary>
    Private Class ColumnAligner
        Inherits ShapeAligner

        Public Sub New(model As Model,
                       shapesToAlign As List(Of Shape),
                       currentSlide As Slide)

            MyBase.New(model, shapesToAlign, currentSlide)

        End Sub

        Protected Overrides Sub MoveShapeInsideFirstPairOfNinjaLines(shape As Shape)
            HorizontalNinjaLines.MoveShapeInsideNinjaLines(shape)
        End Sub

        Protected Overrides Sub MaintainAlignmentOrderWithinCurrentVector(shapesInCurrentVector As ShapeRange)
            shapesInCurrentVector.Align(MsoAlignCmd.msoAlignMiddles)
        End Sub

        Protected Overrides Sub DistributeSelectedShapesInCurrentVector()
            HorizontalNinjaLines.DistributeSelectedShapesInNinjaLines()
        End Sub

        Protected Overrides Sub AlignShapesInsideVector(shapesInCurrentVector As ShapeRange)
            shapesInCurrentVector.Align(MsoAlignCmd.msoAlignCenters)
        End Sub

        Protected Overrides Sub MoveShapeInsideSecondPairOfNinjaLines(shape As Shape)
            VerticalNinjaLines.MoveShapeInsideNinjaLines(shape)
        End Sub

        Protected Overrides Sub MaintainAlignmentOrderOfVectors(shapeRange As ShapeRange)
            shapeRange.Align(MsoAlignCmd.msoAlignCenters)
        End Sub

        Protected Overrides Sub DistributeVectorsInGrid()
            VerticalNinjaLines.DistributeSelectedShapesInNinjaLines()
        End Sub

        Protected Overrides Sub AlignSameIndexedShapeInEachVector(nthShapeInEachVector As ShapeRange)
            nthShapeInEachVector.Align(MsoAlignCmd.msoAlignMiddles)
        End Sub

        Protected Overrides Sub DistributePerpendicularVectorsInGrid()
            HorizontalNinjaLines.DistributeSelectedShapesInNinjaLines()
        End Sub
    End Class


End Module


End Namespace
