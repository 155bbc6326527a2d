Imports System.Collections.Generic
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports EvtaTra.Utilities
Imports ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange

Namespace DMPresLinkPPT.PitchFlair.Presentation
Public Module Utils
    ''' <summary>
    ''' Returns the shape's unique Id, if it is not a group shape.
    ''' NOTE: the Id CAN change. For example, in the following scenario:
    ''' 1) Select a single shape. Copy it. Paste it.
    ''' 2) Select the new shape. Enter a group.
    ''' 3) Exit the group. The Id of the shape will now be different in PowerPoint 2016 than before the group was entered.
    ''' </summary>
    Public Function TryGetShapeId(shape As Shape) As String
        Try
            Return shape.Id.ToString()
        Catch ex As Exception
            ' The only known way for this to fail is inside of a group.
            Logger.LogError(ex)
            Return ""
        End Try
    End Function

    Public Function TryGetTextFromShape(shape As Shape) As String
        Try
            ' A shape without a text frame gives "", the same as an empty text frame.
            If shape.HasTextFrame <> MsoTriState.msoTrue Then
                Return ""
            End If
            Return shape.TextFrame.TextRange.Text
        Catch ex As Exception
            Logger.LogError(ex)
            Return ""
        End Try
    End Function

    Public Function TryGetShapeRangeForFullSlide(app As Microsoft.Office.Interop.PowerPoint.Application, ByRef failureReason As String) _
    As ShapeRange
        Try
            Dim selection As Selection = app.ActiveWindow?.Selection
            ' With no active window, both comparisons give Nothing, which counts as False. The
            ' access on the next lines then throws, and the Catch turns that into the failure
            ' reason.
            If selection?.Type = PpSelectionType.ppSelectionShapes OrElse selection?.Type = PpSelectionType.ppSelectionText Then
                failureReason = "Shapes selected"
                Return Nothing
            End If
            failureReason = Nothing
            Dim slideRange As SlideRange = app.ActiveWindow.Selection.SlideRange
            ' An empty slide range is not caught here; indexing it below throws and the Catch
            ' reports it.
            If slideRange.Count > 1 Then
                failureReason = "More than 1 slide selected"
                Return nothing
            End If
            Return slideRange(1).Shapes.Range()
        Catch ex As Exception
            failureReason = "Error selecting shapes: " & ex.Message
            logger.LogError(ex)
            Return nothing
        End Try
    End Function
    Public Function TryGetShapeSelection(app As Microsoft.Office.Interop.PowerPoint.Application, ByRef shapeRange As ShapeRange, _
                                         ByRef failureReason As String) As Boolean
        shapeRange = Nothing
        ' No window or no selection counts as no selection.
        Dim selectionType = If(app.ActiveWindow?.Selection?.Type, PpSelectionType.ppSelectionNone)
        If selectionType <> PpSelectionType.ppSelectionShapes Then
            ' A text selection is accepted because text being edited still belongs to a shape in
            ' ShapeRange.
            If selectionType <> PpSelectionType.ppSelectionText Then
                failureReason = "You must select at least one shape before using ReSlide."
                Return False
            End If
        End If

        shapeRange = app.ActiveWindow.Selection.ShapeRange
        ' If the selection contains an image, we need to exit.
        If shapeRange.Shapes().Any(Function (shape) shape.Type = MsoShapeType.msoPicture) Then
            failureReason = "ReSlide currently does not support images. Please change your selection and try again."
            return False
        End If
        failureReason = Nothing
        Return True
    End Function
    
    Public Sub ReplaceContent(newSlide As Slide, newContent As List(Of PitchFlair.Inputs.InputInfo))
        Dim allShapes As List(Of Shape)= GetAllShapesFromRange(newSlide.Shapes.Range())
        For Each inputInfo In newContent
            Try
                ' Name lookup runs only when the ID lookup returns Nothing. A failure for one
                ' input is logged and the loop moves on to the next input.
                Dim targetShape As Shape = If(GetShapeFromId(inputInfo.ID, allShapes),
                                              GetShapeFromName(newSlide, inputInfo.Name))
                If targetShape Is Nothing Then
                    Throw New Exception($"Target shape not found: ID={inputInfo.ID}, Name={inputInfo.Name}")
                End If
                targetShape.TextFrame.TextRange.Text = inputInfo.Text
                ' msoFalse adds each updated shape to the current selection instead of replacing
                ' it, so all updated shapes end up selected.
                targetShape.Select(MsoTriState.msoFalse)
            Catch ex As Exception
                logger.LogError(ex)
            End Try
        Next
    End Sub

    Private Function GetShapeFromName(newSlide As Slide, name As String) As Shape
        Return newSlide.Shapes(name)
    End Function
    
    Private Function GetShapeFromId(id As String, allShapes As List(Of Shape)) As Shape
        Try
            ' Check if this is a table cell ID (contains colons)
            If id IsNot Nothing AndAlso id.Contains(":") Then
                Dim parts() As String = id.Split(":"c)

                ' Ensure we have the expected format for a table cell ID
                If parts.Length <> 3 Then
                    Return Nothing
                End If

                ' Parse the parts
                Dim tableId As Integer = Integer.Parse(parts(0))
                Dim row As Integer = Integer.Parse(parts(1))
                Dim col As Integer = Integer.Parse(parts(2))

                ' Find the table by ID
                For Each s As Shape in allShapes
                    If s.Id = tableId AndAlso s.HasTable = MsoTriState.msoTrue Then
                        Dim tbl As Table = s.Table

                        ' Validate cell coordinates are within bounds
                        If row <= tbl.Rows.Count AndAlso col <= tbl.Columns.Count Then
                            ' Return the shape in the specified cell
                            Return tbl.Cell(row, col).Shape
                        End If
                    End If
                Next

                Return Nothing
            End If

            ' For non-table shapes, try to parse the ID directly
            Dim shapeId As Integer = 0
            If Not String.IsNullOrEmpty(id) AndAlso Integer.TryParse(id, shapeId) Then
                For Each shape As Shape in allShapes
                    If shape.Id = shapeId Then
                        Return shape
                    End If
                Next
            End If
        Catch ex As Exception
            ' In case of any parsing errors, rethrow with context
            Throw New Exception($"Error getting shape from ID '{id}': {ex.Message}")
        End Try

        Return Nothing
    End Function


    Public Function GetAllShapesFromRange(shapeRange As ShapeRange) As List(Of Shape)
        Dim result As New List(Of Shape)
        For Each s As Shape In shapeRange
            ' Each group's members are added before the group shape itself, and the group is kept
            ' as well. Only one level is expanded, so members of a nested group are not listed.
            If (s.Type = MsoShapeType.msoGroup) Then
                For Each ss As Shape In s.GroupItems
                    result.Add(ss)
                Next
            End If
            result.Add(s)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Creates a duplicate slide in the presentation, targeting the direct object of the Selection.SlideRange object.
    ''' We have to do this awkward dance of using slide selection -> duplicate -> select duplicated rather than
    ''' duplicating the input slide, because if we select the new slide (say, for the OOXML content paste) while
    ''' the input slide is still selected, we get weird selection behavior (multiple slides selected, etc.)
    ''' </summary>
    Public Function DuplicateSlide(app As Microsoft.Office.Interop.PowerPoint.Application) As Slide
        Dim presentation = app.ActivePresentation
        Dim slideRange As SlideRange = app.ActiveWindow.Selection.SlideRange
        ' Duplicate returns a SlideRange; only the first selected slide is duplicated.
        Return slideRange(1).Duplicate()(1)
    End Function

End Module
End Namespace
