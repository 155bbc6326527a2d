' Swaps or rotates the positions of chosen PowerPoint shapes, either by top-left corner or by
' center, including shapes nested inside groups. The public subs wrap the work in one undo step.
' GetShapesToShift then finds the group entries that hold the two shapes. ShiftGroupShapes walks a
' chain of ItemNode entries and ungroups each level until every target id is a direct child. At
' that level a ShapeShifter subclass rotates the shapes in left-to-right reading order, and each
' ungrouped level is regrouped under its old name on the way back up.
Imports System.Reflection
Imports DMPPTLib_NET.DMPPTUtilities
Imports System.Runtime.CompilerServices
Imports EvtaTra.Utilities
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Core = Microsoft.Office.Core

Namespace DMPresLinkPPT.ShapeTools.ShiftShapes
    Public Module Operation

        Public Sub SafeShiftShapesByTopLeft(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape)
            ' The called shifter catches and logs every Exception itself, so EndUndo is still
            ' reached when shifting fails part way, and any partial moves land in the same undo
            ' entry.
            mDOM.oDMPPTLib.iPres.BeginUndo()
            ShapeShifter.ShiftShapesByTopLeftWithinGroup(firstShape, secondShape)
            mDOM.oDMPPTLib.iPres.EndUndo("Rearrange Top and Left Position of Shapes in Group")
        End Sub

        Public Sub SafeShiftShapesByCenter(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape)
            mDOM.oDMPPTLib.iPres.BeginUndo()
            ShapeShifter.ShiftShapesByCenterWithinGroup(firstShape, secondShape)
            mDOM.oDMPPTLib.iPres.EndUndo("Rearrange Center Position of Shapes in Group")
        End Sub

        ''' <summary>
        ''' Template for a shift: ShiftShapes fixes the order of moves and the subclasses only
        ''' decide which coordinates are read and written. The shared members handle group traversal
        ''' and pass the instance's ShiftShapes in as a delegate.
        ''' </summary>
        Friend MustInherit Class ShapeShifter

            ''' <summary>
            ''' Gets the position of the first shape as necessary.  Some shift types will need to store the first shape in memory before shift.
            ''' </summary>
            Protected MustOverride Sub GetFirstShapePosition(firstShape As PowerPoint.Shape, ByRef rFirstXPosition As Double, ByRef rFirstYPosition As Double)

            ''' <summary>
            ''' Shifts the first shape into the position of the second.
            ''' </summary>
            Protected MustOverride Sub ShiftFirstShapeIntoPositionOfSecond(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape)

            ''' <summary>
            ''' Shifts the shape (typically the first) into the defined position. Used as a final placement action
            ''' </summary>
            Protected MustOverride Sub ShiftShapeIntoPosition(shape As PowerPoint.Shape, xPosition As Double, yPosition As Double)

            ''' <summary>
            ''' Shift shapes by shape top and left position.  Works both for groups and shapes.
            ''' </summary>
            Friend Shared Sub ShiftShapesByTopLeftWithinGroup(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape)
                Try
                    Dim parentsNodes As New List(Of ItemNode)
                    Dim firstShapeGroupId As KeyValuePair(Of Integer, IEnumerable(Of Integer))
                    Dim secondShapeGroupId As KeyValuePair(Of Integer, IEnumerable(Of Integer))
                    ' On return, each of the two group pairs holds either the group entry
                    ' containing that shape or a pair made from the shape's own id.
                    Dim groupShapeIds = GetShapesToShift(firstShape, secondShape, firstShapeGroupId, secondShapeGroupId, parentsNodes)
                    Dim shifter As New TopLeftShifter
                    ' The slide is taken from the first shape's Parent. If that is not a Slide,
                    ' ShiftGroupShapes throws ArgumentNullException, which is logged here and no
                    ' shape moves.
                    ShiftGroupShapes(TryCast(firstShape.Parent, PowerPoint.Slide), groupShapeIds, firstShapeGroupId, secondShapeGroupId, AddressOf shifter.ShiftShapes, parentsNodes)
                Catch ex As Exception
                    Logger.LogError(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Shift shapes by shape center.
            ''' </summary>
            Friend Shared Sub ShiftShapesByCenter(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape, shapes() As PowerPoint.Shape)
                Try
                    ' Unlike the WithinGroup variants, nothing is ungrouped here, so the caller
                    ' must supply the ordered shapes array and it must contain both shapes.
                    Dim shifter As New CenterShifter
                    shifter.ShiftShapes(firstShape, secondShape, shapes)
                Catch ex As Exception
                    Logger.LogError(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Shift shapes by shape center.  Works both for groups and shapes.
            ''' </summary>
            Friend Shared Sub ShiftShapesByCenterWithinGroup(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape)
                Try
                    Dim parentsNodes As New List(Of ItemNode)
                    Dim firstShapeGroupId As KeyValuePair(Of Integer, IEnumerable(Of Integer))
                    Dim secondShapeGroupId As KeyValuePair(Of Integer, IEnumerable(Of Integer))
                    Dim groupShapeIds = GetShapesToShift(firstShape, secondShape, firstShapeGroupId, secondShapeGroupId, parentsNodes)
                    Dim shifter As New CenterShifter
                    ShiftGroupShapes(TryCast(firstShape.Parent, PowerPoint.Slide), groupShapeIds, firstShapeGroupId, secondShapeGroupId, AddressOf shifter.ShiftShapes, parentsNodes)
                Catch ex As Exception
                    Logger.LogError(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Returns the shapes to group and shift together.
            ''' </summary>
            ''' <param name="firstShape">The first shape to shift.</param>
            ''' <param name="secondShape">The second shape to shift.</param>
            Private Shared Function GetShapesToShift(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape, ByRef firstShapeGroup As KeyValuePair(Of Integer, IEnumerable(Of Integer)), ByRef secondShapeGroup As KeyValuePair(Of Integer, IEnumerable(Of Integer)), ByRef parentsNodes As List(Of ItemNode)) As IEnumerable(Of Integer)
                Dim groupParents = ShapeToolsUtilities.GetNearestParentGroupsContainingSelectedShapes(firstShape, secondShape, parentsNodes)
                ' SingleOrDefault throws if more than one entry lists the id. If none does, it
                ' yields a default pair whose Value is Nothing, which the check below handles.
                firstShapeGroup = groupParents.SingleOrDefault(Function(x) x.Value.Any(Function(id) id = firstShape.Id))
                secondShapeGroup = groupParents.SingleOrDefault(Function(x) x.Value.Any(Function(id) id = secondShape.Id))
                ' A shape that no entry lists stands for itself, so its own id becomes both the
                ' key and the only member.
                If firstShapeGroup.Value Is Nothing OrElse Not firstShapeGroup.Value.Any Then
                    firstShapeGroup = New KeyValuePair(Of Integer, IEnumerable(Of Integer))(firstShape.Id, {firstShape.Id})
                End If
                If secondShapeGroup.Value Is Nothing OrElse Not secondShapeGroup.Value.Any Then
                    secondShapeGroup = New KeyValuePair(Of Integer, IEnumerable(Of Integer))(secondShape.Id, {secondShape.Id})
                End If
                ' The keys are the ids that must all appear together as direct children before the
                ' shift action runs.
                Return groupParents.Keys
            End Function

            ''' <summary>
            ''' Groups shapes together based on the list of shape identifiers, and shifts the group shape into place.
            ''' </summary>
            Private Shared Sub ShiftGroupShapes(slide As PowerPoint.Slide, groupShapeIds As IEnumerable(Of Integer), firstShapeGroup As KeyValuePair(Of Integer, IEnumerable(Of Integer)), secondShapeGroup As KeyValuePair(Of Integer, IEnumerable(Of Integer)), shiftAction As Action(Of PowerPoint.Shape, PowerPoint.Shape, PowerPoint.Shape()), rootNodes As IEnumerable(Of ItemNode))
                If slide Is Nothing Then
                    Throw New ArgumentNullException(NameOf(slide))
                End If
                ' An existing array is reused rather than copied, because the ids are searched
                ' repeatedly further down.
                Dim allShapeIds = If(TypeOf groupShapeIds Is Integer() _
                    , DirectCast(groupShapeIds, Integer()) _
                    , groupShapeIds.ToArray())

                Dim allNodes = If(TypeOf rootNodes Is ItemNode() _
                    , DirectCast(rootNodes, ItemNode()) _
                    , rootNodes.ToArray())

                ' First throws on an empty node list. The first node must be a top-level group on
                ' the slide, and the remaining nodes describe the path below it.
                Dim firstNode As ItemNode = allNodes.First()
                Dim shiftResult As Boolean
                For Each shape As PowerPoint.Shape In slide.Shapes
                    If firstNode.Item.Id = shape.Id Then
                        ' Only the matching top-level shape is processed, and only when it is a
                        ' group with more than one item. Otherwise the loop ends without moving
                        ' anything.
                        If shape.Type = Core.MsoShapeType.msoGroup AndAlso
                           shape.GroupItems?.Count > 1 Then
                            ShiftShapesWithinGroupShapes(shape, firstShapeGroup.Key, secondShapeGroup.Key, allShapeIds, slide, shiftAction, shiftResult, allNodes.Skip(1))
                            If shiftResult Then
                                Exit For
                            End If
                        End If
                    End If
                Next

            End Sub

            ''' <summary>
            ''' Returns the id of the shape that now stands in for parentGroup after regrouping, so
            ''' callers can swap it into their own id lists. shiftResult signals to every level
            ''' above that the shift has been done.
            ''' </summary>
            Private Shared Function ShiftShapesWithinGroupShapes(parentGroup As PowerPoint.Shape, firstGroupId As Integer, secondGroupId As Integer, allGroupIds As IEnumerable(Of Integer), slide As PowerPoint.Slide, shiftAction As Action(Of PowerPoint.Shape, PowerPoint.Shape, PowerPoint.Shape()), ByRef shiftResult As Boolean, parentsNodes As IEnumerable(Of ItemNode)) As Integer
                Dim groupName As String = parentGroup.Name
                Dim parentGroupId As Integer = parentGroup.Id
                Dim allIds As New List(Of Integer)
                If parentGroup.Type = Core.MsoShapeType.msoGroup Then
                    ' Ungroup removes the group and leaves its children loose on the slide, so the
                    ' group must be rebuilt at the end whatever happens.
                    Dim childShapes As PowerPoint.ShapeRange = parentGroup.Ungroup
                    Try
                        Dim groupIds = If(TypeOf allGroupIds Is Integer() _
                            , DirectCast(allGroupIds, Integer()) _
                            , allGroupIds.ToArray())

                        Dim shapes() As PowerPoint.Shape = childShapes.Cast(Of PowerPoint.Shape).ToArray
                        Dim selectedShapes() As PowerPoint.Shape = shapes.Where(Function(child) groupIds.Any(Function(x) child.Id = x)).ToArray
                        allIds.AddRange(shapes.Select(Function(child) child.Id))
                        ' The shift runs only when every wanted id is a direct child at this
                        ' level. Example: groupIds {5,7,9} with children 5, 7, 9 and 12 gives 3
                        ' selected shapes out of 3 wanted, so the shift runs.
                        If selectedShapes.Length = groupIds.Count Then
                            ' First throws if a key is not among the selected children. The
                            ' exception is caught below, and the group is still rebuilt.
                            Dim firstShape = selectedShapes.First(Function(x) x.Id = firstGroupId)
                            Dim secondShape = selectedShapes.First(Function(x) x.Id = secondGroupId)
                            ' The shapes are passed in reading order, so the shift rotates them
                            ' along that order rather than along their z-order.
                            shiftAction.Invoke(firstShape, secondShape, ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes(selectedShapes))
                            shiftResult = True
                        End If
                        If Not shiftResult Then
                            Dim allNodes = If(TypeOf parentsNodes Is ItemNode() _
                                , DirectCast(parentsNodes, ItemNode()) _
                                , parentsNodes.ToArray())
                            Dim firstNode = allNodes.First()
                            For Each _shape As PowerPoint.Shape In shapes
                                ' Only the child that matches the next node on the path is
                                ' descended into. Its old id is dropped because regrouping it
                                ' produces a new shape with a new id, which replaces the old one.
                                If firstNode.Item.Id = _shape.Id Then
                                    allIds.Remove(_shape.Id)
                                    allIds.Add(ShiftShapesWithinGroupShapes(_shape, firstGroupId, secondGroupId, groupIds, slide, shiftAction, shiftResult, allNodes.Skip(1)))
                                    If shiftResult Then
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' After logging, control falls through to the regroup, so an error deep
                        ' down still leaves the slide regrouped.
                        Logger.LogError(Err.Description, ex)
                    End Try
                    ' Distinct guards against adding the same id twice when a nested call returns
                    ' an id that is already in the list.
                    Return ShapeToolsUtilities.GroupShapeByIds(slide, allIds.Distinct, groupName)
                Else
                    ' A non-group shape is not altered, so its id stays valid.
                    Return parentGroupId
                End If
            End Function

            ''' <summary>
            ''' Rotates positions along the ordered array. The first shape takes the second's place,
            ''' every shape between them steps one slot toward the first shape's old place, and the
            ''' last shape in that run takes the saved original position. Example: A B C D with the
            ''' first shape D (index 3) and the second shape A (index 0): D goes to A's spot, A to
            ''' B's, B to C's, and C to D's saved spot.
            ''' </summary>
            Friend Sub ShiftShapes(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape, shapes() As PowerPoint.Shape)

                Try

                    If shapes Is Nothing Then
                        Throw New ArgumentNullException(NameOf(shapes))
                    End If
                    If firstShape Is Nothing Then
                        Throw New ArgumentNullException(NameOf(firstShape))
                    End If
                    If secondShape Is Nothing Then
                        Throw New ArgumentNullException(NameOf(secondShape))
                    End If

                    Dim firstShapeIndex As Integer
                    Dim secondShapeIndex As Integer

                    GetShapeIndices(shapes, firstShape, secondShape, firstShapeIndex, secondShapeIndex)

                    Dim firstShapeFirstXPosition As Double
                    Dim firstShapeFirstYPosition As Double
                    ' Saved before any move, because the first shape's position is overwritten on
                    ' the next line.
                    GetFirstShapePosition(firstShape, firstShapeFirstXPosition, firstShapeFirstYPosition)

                    ShiftFirstShapeIntoPositionOfSecond(firstShape, secondShape)

                    ' Index gap 1 means the shapes are neighbours, so a plain swap is enough. Gap
                    ' 0 cannot occur, because GetShapeIndices throws when both shapes are the
                    ' same.
                    If Math.Abs(firstShapeIndex - secondShapeIndex) > 1 Then
                        If firstShapeIndex > secondShapeIndex Then
                            ' The loop runs forward so that each shape reads its neighbour's
                            ' position before that neighbour moves, so every target is still an
                            ' original position.
                            For index As Integer = secondShapeIndex To firstShapeIndex - 2
                                ShiftFirstShapeIntoPositionOfSecond(shapes(index), shapes(index + 1))
                            Next
                            ShiftShapeIntoPosition(shapes(firstShapeIndex - 1), firstShapeFirstXPosition, firstShapeFirstYPosition)
                        Else
                            ' Mirror case: the first shape comes before the second, so the loop
                            ' walks downward from the second shape and each shape takes its lower
                            ' neighbour's place.
                            For index As Integer = secondShapeIndex To firstShapeIndex + 2 Step -1
                                ShiftFirstShapeIntoPositionOfSecond(shapes(index), shapes(index - 1))
                            Next
                            ShiftShapeIntoPosition(shapes(firstShapeIndex + 1), firstShapeFirstXPosition, firstShapeFirstYPosition)
                        End If
                    Else
                        ShiftShapeIntoPosition(secondShape, firstShapeFirstXPosition, firstShapeFirstYPosition)
                    End If

                Catch ex As Exception
                    Logger.LogError(ex)
                End Try

            End Sub

            ''' <summary>
            ''' ElseIf means a shape whose id matches the first id is never counted as the second.
            ''' Passing the same shape twice therefore leaves the second index empty and throws.
            ''' With repeated ids, the last match wins.
            ''' </summary>
            Private Sub GetShapeIndices(shapes() As PowerPoint.Shape, firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape, ByRef rFirstShapeIndex As Integer, ByRef rSecondShapeIndex As Integer)
                Dim _firstShapeId As Integer = firstShape.Id
                Dim _secondShapeId As Integer = secondShape.Id
                Dim firstShapeIndex As Integer?
                Dim secondShapeIndex As Integer?

                For index As Integer = 0 To shapes.Count - 1
                    If shapes(index).Id = _firstShapeId Then
                        firstShapeIndex = index
                    ElseIf shapes(index).Id = _secondShapeId Then
                        secondShapeIndex = index
                    End If
                Next

                If Not firstShapeIndex.HasValue OrElse Not secondShapeIndex.HasValue Then
                    Throw New Exception("Unable to find shape indexes.")
                End If

                rFirstShapeIndex = firstShapeIndex.Value
                rSecondShapeIndex = secondShapeIndex.Value
            End Sub

        End Class

        ''' <summary>
        ''' Moves shapes by their Left and Top. Shapes of different sizes therefore swap corners,
        ''' not centers.
        ''' </summary>
        Friend Class TopLeftShifter
            Inherits ShapeShifter

            Protected Overrides Sub GetFirstShapePosition(firstShape As PowerPoint.Shape, ByRef rFirstXPosition As Double, ByRef rFirstYPosition As Double)
                rFirstXPosition = firstShape.Left
                rFirstYPosition = firstShape.Top
            End Sub

            Protected Overrides Sub ShiftFirstShapeIntoPositionOfSecond(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape)
                firstShape.Left = secondShape.Left
                firstShape.Top = secondShape.Top
            End Sub

            Protected Overrides Sub ShiftShapeIntoPosition(shape As PowerPoint.Shape, xPosition As Double, yPosition As Double)
                ' Left and Top are Single, while positions are carried as Double, so the values
                ' are narrowed back here.
                shape.Left = CSng(xPosition)
                shape.Top = CSng(yPosition)
            End Sub
        End Class

        ''' <summary>
        ''' Moves shapes so that their centers trade places, which keeps shapes of different sizes
        ''' visually aligned on the same points.
        ''' </summary>
        Friend Class CenterShifter
            Inherits ShapeShifter

            Protected Overrides Sub GetFirstShapePosition(firstShape As PowerPoint.Shape, ByRef rFirstXPosition As Double, ByRef rFirstYPosition As Double)
                rFirstXPosition = firstShape.GetShapeCenterXCoordinate()
                rFirstYPosition = firstShape.GetShapeCenterYCoordinate()
            End Sub

            Protected Overrides Sub ShiftFirstShapeIntoPositionOfSecond(firstShape As PowerPoint.Shape, secondShape As PowerPoint.Shape)
                ' The second shape's center is read at call time. ShiftShapes orders its calls so
                ' that this is still the original position.
                Dim secondShapeXPosition As Double = secondShape.GetShapeCenterXCoordinate()
                Dim secondShapeYPosition As Double = secondShape.GetShapeCenterYCoordinate()
                ShiftShapeIntoPosition(firstShape, secondShapeXPosition, secondShapeYPosition)
            End Sub

            Protected Overrides Sub ShiftShapeIntoPosition(shape As PowerPoint.Shape, xPosition As Double, yPosition As Double)
                ' Converts a center into a top-left corner using the moving shape's own size.
                ' Example: center x 200 with width 100 gives Left 150.
                shape.Left = CSng(xPosition - (shape.Width / 2))
                shape.Top = CSng(yPosition - (shape.Height / 2))
            End Sub

        End Class

    End Module

    ''' <summary>
    ''' One shape in a group tree, with links to its parent and children. Root nodes have no Parent.
    ''' </summary>
    Public Class ItemNode
        Public ReadOnly Property Item As ShapeItem
        Public Property Parent As ItemNode
        Public ReadOnly Property Children As List(Of ItemNode)

        Public Sub New(item As ShapeItem, parent As ItemNode)
            Me._Item = item
            Me.Parent = parent
            Me._Children = New List(Of ItemNode)
        End Sub

        ''' <summary>
        ''' GetParents adds the nearest parent first, and Intersect keeps myKeys' order, so First
        ''' picks the first shared ancestor found when walking up from Me. This relies on the
        ''' dictionary enumerating in insertion order.
        ''' </summary>
        Public Function GetNearestCommonParent(other As ItemNode) As ItemNode
            If other Is Nothing Then
                Throw New ArgumentNullException(NameOf(other))
            End If

            Dim myParents = Me.GetParents()
            Dim otherParents = other.GetParents()

            ' A root node has no parents, so two roots, or a root and any node, have no common
            ' parent here, even though both sit on the same level.
            If myParents.Count = 0 OrElse otherParents.Count = 0 Then
                Return Nothing
            End If

            Dim myKeys = myParents.Select(Function(x) x.Key)
            Dim otherKeys = otherParents.Select(Function(x) x.Key)
            Dim commonKeys = myKeys.Intersect(otherKeys).ToArray

            If commonKeys Is Nothing OrElse Not commonKeys.Any Then
                Return Nothing
            End If

            Return myParents(commonKeys.First)
        End Function

        ''' <summary>
        ''' Depth-first, parent before its own descendants. The node's own id is not included.
        ''' </summary>
        Public Function GetAllChildrenIdentifiers() As IEnumerable(Of Integer)
            Dim allChildren As New List(Of Integer)

            If Me.Children IsNot Nothing AndAlso Me.Children.Any Then
                For Each child In Me.Children
                    allChildren.Add(child.Item.Id)
                    allChildren.AddRange(child.GetAllChildrenIdentifiers)
                Next
            End If

            Return allChildren
        End Function

        ''' <summary>
        ''' Depth-first search over the given nodes and all their descendants. Returns the first
        ''' match, or Nothing when the id is absent.
        ''' </summary>
        Public Shared Function FindById(id As Integer, nodes As IEnumerable(Of ItemNode)) As ItemNode
            For Each node In nodes
                If node.Item.Id = id Then
                    Return node

                Else
                    Dim child = FindById(id, node.Children)
                    If child IsNot Nothing Then
                        Return child
                    End If
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Maps each direct child's id to the ids of that child's descendants. The child's own id
        ''' is not in its list, and a leaf child maps to an empty list. Duplicate child ids make Add
        ''' throw.
        ''' </summary>
        Public Function GetFirstLevelChildren() As Dictionary(Of Integer, IEnumerable(Of Integer))
            Dim result As New Dictionary(Of Integer, IEnumerable(Of Integer))
            For Each child In Me.Children
                Dim allChildren As New List(Of Integer)
                allChildren.AddRange(child.GetAllChildrenIdentifiers)
                result.Add(child.Item.Id, allChildren)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Walks up to the root, nearest parent first. A parent id seen twice, as in a cycle, makes
        ''' Add throw instead of looping forever.
        ''' </summary>
        Public Function GetParents() As Dictionary(Of Integer, ItemNode)
            Dim current = Me
            Dim parents As New Dictionary(Of Integer, ItemNode)

            While current.Parent IsNot Nothing
                parents.Add(current.Parent.Item.Id, current.Parent)
                current = current.Parent
            End While

            Return parents
        End Function

    End Class

    ''' <summary>
    ''' Id and name of one shape as recorded in the tree.
    ''' </summary>
    Public Class ShapeItem
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String

        Public Sub New(id As Integer, name As String)
            Me._Id = id
            Me._Name = name
        End Sub


        ''' <summary>
        ''' Writes the backing field directly, so Id stays read-only for callers but can still be
        ''' updated in place.
        ''' </summary>
        Public Sub ReplaceId(newId As Integer)
            Me._Id = newId
        End Sub
    End Class

End Namespace
