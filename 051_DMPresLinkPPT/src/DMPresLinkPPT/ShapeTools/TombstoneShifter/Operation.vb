' Inserts a new tombstone shape into a grid of tombstones and shifts the others to make room.
' PromptUserToConfigureTombstoneShift opens a non-modal picker; when it closes, the chosen
' tombstone and the before/after choice go to a callback as a Configuration. SafeShiftTombstones
' then wraps ShiftTombstonesByCenter in one undo entry. ShiftTombstonesByCenter sorts the grid
' into reading order, appends the new shape, and asks GetTombstoneToInsertBefore which shape to
' shift around. When the grid was a single group, it ungroups the grid and then regroups it under
' the old name.
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT.ShapeTools.TombstoneShifter
Public Module [Operation]
    Public Sub PromptUserToConfigureTombstoneShift(
        ByVal finishedSelectionCallback As Action(Of Configuration),
        ByVal selectionModel As PowerPointSelectionModel,
        Optional isGridGrouped As Boolean = False)

        If finishedSelectionCallback Is Nothing Then Throw New ArgumentNullException("finishedSelectionCallback")

        ' isGridGrouped becomes the view model's showUndoWarningMessage argument.
        Dim viewModel As New TombstoneShifterConfiguratorViewModel(selectionModel, isGridGrouped)
        Dim view As New TombstoneShifterConfiguratorView(viewModel)

        Dim shapePickerWindowClosedHandler As EventHandler = Nothing
        shapePickerWindowClosedHandler =
            Sub()
                ' The handler removes itself, so the callback runs only once per dialog.
                RemoveHandler view.Closed, shapePickerWindowClosedHandler
                Dim configuration As Configuration = viewModel.Configuration
                ' A cancelled dialog leaves SelectedTombstone as Nothing. Only the first selected
                ' shape is used.
                configuration.SelectedTombstone = If(view.AcceptedSelection, selectionModel.SelectedShapes?(0), Nothing)

                ' Both models are disposed before the callback runs, so the callback must rely
                ' only on the returned Configuration.
                viewModel.Dispose()
                selectionModel.Dispose()

                finishedSelectionCallback(configuration)
            End Sub
        AddHandler view.Closed, shapePickerWindowClosedHandler

        view.Show()
        ' Show does not block, so focus goes back to the active PowerPoint window, where the user
        ' can pick the tombstone while the dialog stays open.
        mDOM.HostApp.ActiveWindow.Activate()
    End Sub

    Public Sub SafeShiftTombstones(tombstoneGrid As List(Of PowerPoint.Shape), tombstoneToAdd As PowerPoint.Shape, configuration As Configuration)
        mDOM.oDMPPTLib.iPres.BeginUndo()
        ' ShiftTombstonesByCenter catches its own exceptions, so EndUndo is still reached.
        [Operation].ShiftTombstonesByCenter(tombstoneGrid, tombstoneToAdd, configuration)
        mDOM.oDMPPTLib.iPres.EndUndo("Tombstone Shifter")
    End Sub

    Public Sub ShiftTombstonesByCenter(tombstoneGrid As IEnumerable(Of PowerPoint.Shape), tombstoneToAdd As PowerPoint.Shape, configuration As Configuration)
        Try
            Dim isGridGrouped = False
            Dim gridGroupName = ""
            Dim ungroupedTombstone As PowerPoint.Shape = Nothing
            Dim tombstoneShapesList As New List(Of PowerPoint.Shape)(tombstoneGrid)
            ' A grid that is one group shape is ungrouped so its members can be moved one by one.
            ' Its name is kept for regrouping.
            If tombstoneShapesList.Count = 1 AndAlso tombstoneShapesList.Item(0).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                isGridGrouped = True
                gridGroupName = tombstoneShapesList.Item(0).Name
                tombstoneShapesList = New List(Of PowerPoint.Shape)(tombstoneShapesList.Item(0).Ungroup.Shapes())
            End If

            Try
                Dim tombstoneShapes() As PowerPoint.Shape = ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes(tombstoneShapesList)

                If tombstoneShapes Is Nothing OrElse tombstoneShapes.Length < 2 Then Throw New Exception("Not enough recognized tombstones to conduct shift.")

                ' The last tombstone in reading order is the one expected to leave the group once
                ' the others shift.
                ungroupedTombstone = tombstoneShapes(tombstoneShapes.Length - 1)
                ' ReDim Preserve adds one slot. Four tombstones at indices 0-3 become five slots,
                ' and the new shape goes into index 4.
                ReDim Preserve tombstoneShapes(tombstoneShapes.Length)
                tombstoneShapes(tombstoneShapes.Length - 1) = tombstoneToAdd

                Dim baseTombstone As PowerPoint.Shape = GetTombstoneToInsertBefore(configuration, tombstoneShapes)

                If baseTombstone.Id <> tombstoneToAdd.Id Then
                    ShapeTools.ShiftShapes.Operation.ShapeShifter.ShiftShapesByCenter(tombstoneToAdd, baseTombstone, tombstoneShapes)
                Else
                    ' The base is the new shape itself only when "After" was chosen on the last
                    ' grid tombstone. Nothing moves then, and group membership stays unchanged.
                    ungroupedTombstone = Nothing
                End If

                '** To preserve the length of the tombstones in the case that new tombstone meets the array, we can assume
                '** that the last tombstone should be replaced by our new one. We could just check to see the last one is
                '** replaced with the new one, but we have extra logic to find that if needed. The logic is just incase
                '** something other than what I expect happens, I will just replace the last tombstone.
            Catch ex As Exception
                Logger.LogError(ex)
                ' Clearing the value means a failed shift still regroups the original members, so
                ' the grid is not left ungrouped.
                ungroupedTombstone = Nothing
                '** The try catch just ensures that the grouping of tombstones continues to work.
            End Try

            If Not isGridGrouped Then Return

            Dim tombstoneIds As List(Of Integer) = tombstoneShapesList.Select(Of Integer)( _
                Function(shape As PowerPoint.Shape)
                    Return shape.Id
                End Function).ToList

            ' Example: a grid A, B, C, D with new shape E shifted in before B regroups as A, B, C,
            ' E. D drops out, so the group keeps four members.
            If ungroupedTombstone IsNot Nothing Then
                tombstoneIds.Remove(ungroupedTombstone.Id)
                tombstoneIds.Add(tombstoneToAdd.Id)
            End If

            Dim tombstoneParent As PowerPoint.Slide = DMPPTLib.SafePPTCalls.TryGetShapeParent(tombstoneToAdd)
            If tombstoneParent Is Nothing Then Throw New Exception("Unable to detect slide.")
            ShapeToolsUtilities.GroupShapeByIds(tombstoneParent, tombstoneIds, gridGroupName)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Function GetTombstoneToInsertBefore(configuration As Configuration, tombstoneShapes As PowerPoint.Shape()) As PowerPoint.Shape
        Dim selectedTombstone As PowerPoint.Shape = configuration.SelectedTombstone
        ' A shape picked inside a group is replaced by its parent group, so its Id can match the
        ' top-level grid shapes. A Nothing selection throws here, and the caller's catch logs it.
        If selectedTombstone.Child = Microsoft.Office.Core.MsoTriState.msoTrue Then selectedTombstone = selectedTombstone.ParentGroup

        If configuration.InsertBeforeOrAfterSelectedTombstone = Configuration.PlaceRelativeToSelectedTombstone.After Then
            Dim selectedTombstoneIndexInOriginalSelection As Integer = -1
            ' The loop stops before the appended new shape. "After" then returns the following
            ' shape in reading order, which for the last grid tombstone is the new shape itself.
            For i As Integer = 0 To tombstoneShapes.Length - 2
                If tombstoneShapes(i).Id <> selectedTombstone.Id Then Continue For
                selectedTombstoneIndexInOriginalSelection = i + 1
                Exit For
            Next
            If selectedTombstoneIndexInOriginalSelection < 0 Then
                Throw New Exception("Unable to find tombstone in original selection.")
            Else
                Return tombstoneShapes(selectedTombstoneIndexInOriginalSelection)
            End If
        Else
            Return selectedTombstone
        End If
    End Function

    ''' <summary>
    ''' Filled in by the configurator: the before/after choice from its view model, and
    ''' SelectedTombstone from the close handler.
    ''' </summary>
    Public Class Configuration
        Public Enum PlaceRelativeToSelectedTombstone
            Before
            After
        End Enum

        Public Property InsertBeforeOrAfterSelectedTombstone As PlaceRelativeToSelectedTombstone
        Public Property SelectedTombstone As PowerPoint.Shape
    End Class
End Module
End Namespace
