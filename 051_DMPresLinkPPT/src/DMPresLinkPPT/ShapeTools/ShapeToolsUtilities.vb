' Helpers for PowerPoint shape tools: they order shapes by their position on the slide or by name,
' show a non-modal shape picker that hands the chosen shapes to a callback when it closes, copy a
' shape to another slide, and work with group nesting. The group hierarchy is found by ungrouping
' each group on the slide and recording its members in ItemNode trees. Each group is then rebuilt
' by Id through GroupShapeByIds, and the returned group Id is written back into its node. Callers
' of GetNearestParentGroupsContainingSelectedShapes should therefore expect every group on the
' slide to have been regrouped as a side effect.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports DMPresLinkPPT.ShapeTools.ShiftShapes
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange
Imports DMVBLibB.iScreen

Namespace DMPresLinkPPT.ShapeTools
Public Module ShapeToolsUtilities
    ''' <summary>
    ''' Ways a caller can order shapes: by reading position, by selection, or alphabetically by
    ''' name.
    ''' </summary>
    Public Enum OrderBy
        LeftToRightReadingOrder
        Selection
        NameAlphabetically
    End Enum

    ''' <summary>
    ''' Gets list of shapes ordered according to the left-to-right reading order.
    ''' </summary>
    Public Function GetLeftToRightReadingOrderOfShapes(shapes As IEnumerable(Of Shape)) As Shape()
        Dim shapesOrdered = New List(Of Shape)(shapes)
        ' Tallest shapes are placed first, so each one starts a row span. A shorter shape whose
        ' vertical center falls inside that span joins the row instead of starting a new one.
        shapesOrdered.Sort(Function(shape1, shape2) shape2.Height.CompareTo(shape1.Height))
        ' Maps each row's vertical span (top, bottom) to the shapes in that row. A span widens as
        ' shapes join it.
        Dim perfectFillingLineSegs = New Dictionary(Of Tuple(Of Single, Single), List(Of Shape))()
        For Each currentShape As Shape In shapesOrdered
            Dim isAllocated = False
            For Each pfls As Tuple(Of Single, Single) In perfectFillingLineSegs.Keys
                ' Example: for a row spanning 100 to 200, a shape with top 150 and height 100 has
                ' center 200 and joins the row, which widens the span to 100 to 250. A shape with
                ' top 180 and height 60 has center 210 and starts its own row, 180 to 240.
                Dim shapeCenter = currentShape.GetShapeCenterYCoordinate()
                If shapeCenter <= pfls.Item2 AndAlso shapeCenter >= pfls.Item1 Then
                    Dim shapesList = perfectFillingLineSegs.Item(pfls)
                    shapesList.Add(currentShape)
                    ' The key holds the span, so it is replaced with a widened one. Changing the
                    ' dictionary during its Keys enumeration works only because Exit For leaves
                    ' the loop right after.
                    perfectFillingLineSegs.Remove(pfls)
                    perfectFillingLineSegs.Add(
                        New Tuple(Of Single, Single)(
                            Math.Min(pfls.Item1, currentShape.Top),
                            Math.Max(pfls.Item2, currentShape.Top + currentShape.Height)),
                        shapesList)
                    isAllocated = True
                    Exit For
                End If
            Next pfls
            If Not isAllocated Then
                Dim newLineSeg = New Tuple(Of Single, Single)(currentShape.Top, currentShape.Top + currentShape.Height)
                perfectFillingLineSegs(newLineSeg) = New List(Of Shape)()
                perfectFillingLineSegs(newLineSeg).Add(currentShape)
            End If
        Next currentShape
        Dim periodsList = perfectFillingLineSegs.Keys.ToList()
        ' Rows are ordered by their top edge, and the shapes in each row by horizontal center,
        ' giving a top-to-bottom, left-to-right result. Empty input returns an empty array.
        periodsList.Sort(Function(tuple1, tuple2) tuple1.Item1.CompareTo(tuple2.Item1))
        Dim shapesResult = New List(Of Shape)()
        For Each period As Tuple(Of Single, Single) In periodsList
            perfectFillingLineSegs.Item(period).Sort(Function(shape1, shape2) shape1.GetShapeCenterXCoordinate().CompareTo(shape2.GetShapeCenterXCoordinate()))
            shapesResult.AddRange(perfectFillingLineSegs(period))
        Next
        Return shapesResult.ToArray()
    End Function

    Public Function GetAlphabeticalReadingOrderOfShapes(shapes As IEnumerable(Of Shape)) As Shape()
        Dim shapesOrdered = New List(Of Shape)(shapes)
        ' String.Compare without options is culture-sensitive and case-aware, so name order
        ' follows the current culture.
        shapesOrdered.Sort(Function(shape1, shape2) String.Compare(shape1.Name, shape2.Name))
        Return shapesOrdered.ToArray()
    End Function

    ''' <summary>
    ''' Shows the picker without blocking and returns at once. The result arrives through the
    ''' callback when the window closes: the first selected shape if the user accepted, otherwise
    ''' Nothing. Both the view model and the passed selectionModel are disposed before the callback,
    ''' so the caller must not reuse selectionModel afterwards.
    ''' </summary>
    Public Sub PromptUserToSelectSingleShape(finishedSelectionCallback As Action(Of Shape),
                                             selectionModel As PowerPointSelectionModel,
                                             Optional descriptionOfShape As String = Nothing,
                                             Optional selectionPrompt As String = Nothing,
                                             Optional showUndoWarningMessage As Boolean = False)
        If finishedSelectionCallback Is Nothing Then
            Throw New ArgumentNullException("finishedSelectionCallback")
        End If
        Dim shapeSelectionVM = New SingleShapePickerViewModel(selectionModel, descriptionOfShape, selectionPrompt, True, showUndoWarningMessage)
        Dim view As fShapePicker = New fShapePicker(shapeSelectionVM)
        Dim handler As EventHandler = Sub(sender, e)
                                          Try
                                              ' The handler detaches itself first, so the callback
                                              ' runs once per picker.
                                              RemoveHandler view.Closed, handler
                                              ' If SelectedShapes is Nothing the result is
                                              ' Nothing. An empty list would throw here, which
                                              ' ends in the error message rather than the
                                              ' callback.
                                              Dim acceptedShape As Shape = If(view.AcceptedSelection, selectionModel.SelectedShapes?(0), Nothing)
                                              shapeSelectionVM.Dispose()
                                              selectionModel.Dispose()
                                              finishedSelectionCallback(acceptedShape)
                                          Catch ex As Exception
                                              Logger.LogError(ex)
                                              DMMsgBox("", BelreVo.Office.Productivity.Core.Properties.MessageResources.ShapeToolFailed, MsgBoxStyle.OkOnly, dmPlainCaption)
                                          End Try
                                      End Sub
        AddHandler view.Closed, handler
        view.Show()
        ' Hands focus back to the PowerPoint window, so shapes can be selected there while the
        ' picker stays open.
        HostApp.ActiveWindow.Activate()
    End Sub

    ''' <summary>
    ''' Same flow as the single-shape picker, except that a declined selection gives an empty list
    ''' rather than Nothing.
    ''' </summary>
    Public Sub PromptUserToSelectShapes(finishedSelectionCallback As Action(Of List(Of Shape)),
                                        selectionModel As PowerPointSelectionModel,
                                        Optional descriptionOfShapes As String = Nothing,
                                        Optional selectionPrompt As String = Nothing)
        If finishedSelectionCallback Is Nothing Then
            Throw New ArgumentNullException("finishedSelectionCallback")
        End If
        Dim shapesSelectionVM = New MultiShapePickerViewModel(selectionModel, descriptionOfShapes, selectionPrompt)
        Dim view As fShapePicker = New fShapePicker(shapesSelectionVM)
        Dim handler As EventHandler = Sub(sender, e)
                                          Try
                                              RemoveHandler view.Closed, handler
                                              Dim acceptedShapes As List(Of Shape) = If(view.AcceptedSelection, selectionModel.SelectedShapes, New List(Of Shape)())
                                              shapesSelectionVM.Dispose()
                                              selectionModel.Dispose()
                                              finishedSelectionCallback(acceptedShapes)
                                          Catch ex As Exception
                                              Logger.LogError(ex)
                                              DMMsgBox("", BelreVo.Office.Productivity.Core.Properties.MessageResources.ShapeToolFailed, MsgBoxStyle.OkOnly, dmPlainCaption)
                                          End Try
                                      End Sub
        AddHandler view.Closed, handler
        view.Show()
        HostApp.ActiveWindow.Activate()
    End Sub

    ''' <summary>
    ''' Returns the first-level children of the nearest group containing both shapes and fills
    ''' parentsNodes with the first shape's ancestors in reversed order. If either shape is missing
    ''' from the hierarchy, or there is no common parent, it throws InvalidOperationException. In
    ''' the missing-shape case parentsNodes is left uncleared.
    ''' </summary>
    Public Function GetNearestParentGroupsContainingSelectedShapes(firstShape As Shape,
                                                                   secondShape As Shape,
                                                                   ByRef parentsNodes As List(Of ItemNode)) As Dictionary(Of Integer, IEnumerable(Of Integer))
        If firstShape Is Nothing Then Throw New ArgumentNullException("firstShape")
        If secondShape Is Nothing Then Throw New ArgumentNullException("secondShape")
        Dim parentSlide = TryCast(firstShape.Parent, Slide)
        If parentSlide Is Nothing Then Throw New ArgumentException("Can't detect slide")
        ' Building the hierarchy ungroups and regroups every group on the slide, so group Ids on
        ' the slide are replaced.
        Dim hierarchy = GetShapesHierarchy(parentSlide).ToArray
        Dim nodeOfFirstShape = ItemNode.FindById(firstShape.Id, hierarchy)
        Dim nodeOfSecondShape = ItemNode.FindById(secondShape.Id, hierarchy)
        If nodeOfFirstShape IsNot Nothing AndAlso nodeOfSecondShape IsNot Nothing Then
            Dim commonParent = nodeOfFirstShape.GetNearestCommonParent(nodeOfSecondShape)
            parentsNodes.Clear()
            If commonParent IsNot Nothing Then
                parentsNodes.AddRange(nodeOfFirstShape.GetParents.Values.Reverse().ToArray())
                Return commonParent.GetFirstLevelChildren()
            End If
        End If
        Throw New InvalidOperationException("You must select shapes within a group shape.")
    End Function

    Public Function GroupShapeByIds(slide As Slide, ids As IEnumerable(Of Integer), Optional initialGroupName As String = Nothing) As Integer
        Dim idxToGroup = New List(Of Integer)()
        ' Reuses the argument if it is already an array, avoiding a copy.
        Dim idsArray = If(TryCast(ids, Integer()), ids.ToArray)
        For Each indId As Integer In idsArray
            ' Searches only top-level slide shapes (1-based), so the cost is ids × shapes. Shapes
            ' inside groups are not found.
            For idx = 1 To slide.Shapes.Count
                If slide.Shapes(idx).Id = indId Then
                    idxToGroup.Add(idx)
                    Exit For
                End If
            Next idx
        Next indId
        ' Missing Ids are logged only, and the shapes that were found are still grouped.
        If idxToGroup.Count <> idsArray.Count Then
            Logger.LogError($"Not all shapes are found. The group '{initialGroupName}' will not contain all the original shapes.")
        End If
        Dim shapeGroup = slide.Shapes.Range(idxToGroup.ToArray()).Group()
        If initialGroupName IsNot Nothing Then shapeGroup.Name = initialGroupName
        ' Returns the new group's Id, which GetChildShapes writes back into the matching node.
        Return shapeGroup.Id
    End Function

    Public Sub DuplicateShapeOnSlide(sourceShape As Shape,
                                     targetSlide As Slide)
        If targetSlide Is Nothing Then
            Throw New ArgumentNullException("targetSlide")
        End If
        If sourceShape Is Nothing Then
            Throw New ArgumentNullException("sourceShape")
        End If
        Try
            ' An autoshape is recreated with the same type and geometry, and its formatting is
            ' copied onto the newest shape, the one just added at the end of the collection. Other
            ' shapes go through the clipboard: duplicate, cut, paste into the target, then clear
            ' the clipboard.
            If sourceShape.Type = MsoShapeType.msoAutoShape Then
                targetSlide.Shapes.AddShape(sourceShape.AutoShapeType,
                                            sourceShape.Left,
                                            sourceShape.Top,
                                            sourceShape.Width,
                                            sourceShape.Height)
                sourceShape.PickUp()
                targetSlide.Shapes(targetSlide.Shapes.Count).Apply()
            Else
                Dim shapeCopy = sourceShape.Duplicate()(1)
                shapeCopy.Cut()
                targetSlide.Shapes.PasteSpecial(PpPasteDataType.ppPasteDefault, MsoTriState.msoFalse)
                ClearoutClipboard()
                ' The pasted shape is taken as the last one in the target's collection and moved
                ' to the source's coordinates.
                shapeCopy = targetSlide.Shapes(targetSlide.Shapes.Count)
                shapeCopy.Left = sourceShape.Left
                shapeCopy.Top = sourceShape.Top
                If Marshal.IsComObject(shapeCopy) Then
                    Marshal.ReleaseComObject(shapeCopy)
                End If
            End If
        Catch ex As Exception
            ' The error is logged and rethrown unchanged to the caller.
            Logger.LogError(Err.Description, ex)
            Throw
        End Try
    End Sub

    Public Function AreAllShapesInOneGroup(shapeRange As ShapeRange) As Boolean
        If shapeRange Is Nothing Then Throw New ArgumentNullException("shapeRange")
        ' True when the first item is a group and the range holds exactly one more item than that
        ' group has members. For example, a group of three plus three other shapes gives Count 4.
        ' Whether the others are the group's members is not checked. An empty range fails on the
        ' index.
        Return shapeRange(1).Type = MsoShapeType.msoGroup AndAlso shapeRange(1).GroupItems.Count = shapeRange.Count - 1
    End Function

    ''' <summary>
    ''' Builds one root node per top-level slide shape and recurses into groups. Unlike
    ''' GetChildShapes, this does not check that its argument is a group.
    ''' </summary>
    Private Function GetShapesHierarchy(sourceSlide As Slide) As IEnumerable(Of ItemNode)
        If sourceSlide Is Nothing Then
            Throw New ArgumentNullException("slide")
        End If
        Dim shapeList = New List(Of ItemNode)()
        For shIdx = 1 To sourceSlide.Shapes.Count
            Dim slideShape As Shape = sourceSlide.Shapes(shIdx)
            Dim node = New ItemNode(New ShapeItem(slideShape.Id, slideShape.Name), Nothing)
            shapeList.Add(node)
            GetChildShapes(slideShape, sourceSlide, node)
        Next shIdx
        Return shapeList
    End Function

    ''' <summary>
    ''' A non-group shape returns its own Id untouched. A group is ungrouped and its members are
    ''' recorded under parentNode. Nested groups are handled first, so each one is rebuilt and its
    ''' new Id is collected before the outer group is regrouped.
    ''' </summary>
    Private Function GetChildShapes(currentShape As Shape, sourceSlide As Slide, parentNode As ItemNode) As Integer
        If currentShape.Type <> MsoShapeType.msoGroup Then Return currentShape.Id
        Dim name = currentShape.Name
        Dim shapeIds = New List(Of Integer)()
        Dim ungroupedRange = currentShape.Ungroup()
        For shIdx = 1 To ungroupedRange.Count
            Dim child = ungroupedRange(shIdx)
            Dim childNode = New ItemNode(New ShapeItem(child.Id, child.Name), parentNode)
            parentNode.Children.Add(childNode)
            If child.Type = MsoShapeType.msoGroup Then
                shapeIds.Add(GetChildShapes(child, sourceSlide, childNode))
            Else
                shapeIds.Add(child.Id)
            End If
        Next shIdx
        ' Regroups with the original name and updates the node to the returned Id, keeping the
        ' tree in step with the slide.
        Dim groupId = GroupShapeByIds(sourceSlide, shapeIds, name)
        parentNode.Item.ReplaceId(groupId)
        Return groupId
    End Function
End Module
End Namespace
