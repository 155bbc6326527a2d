' Inserts slides from a presentation file into a target PowerPoint presentation, either as whole
' slides or as shapes fitted into a named placeholder. The options-based overloads first group
' each slide's root shapes in the file through the helper. They then pick an insertion point from
' the current slide selection and either call Slides.InsertFromFile or pass the opened file to the
' IPlaceholderFitter that matches the placeholder's shape type. The ID-based overloads resolve a
' target presentation and slide, insert after that slide, and return the ID and index of each new
' slide. The source-formatting variant copies and pastes one slide at a time through the
' clipboard, then restores the view, the active window and the clipboard. Failures in the options
' path are logged and shown to the user, while the ID-based paths throw.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports DMInterfaces
Imports DMInterfaces.Pitchbook.Models
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports DMPPTLib
Imports DMPresLinkPPT.Interfaces
Imports DMPresLinkPPT.Extensions
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports BelreVo.Office.Productivity.Core.Interfaces
Imports BelreVo.Utilities.Office.PowerPoint.Exceptions
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Linq
Imports InsertPitchbookPowerPointSlidesOptions = DMInterfaces.Pitchbook.Models.InsertPitchbookPowerPointSlidesOptions
Imports Logger = EvtaTra.Utilities.Logger
Imports DMVBLibB.iScreen

Namespace DMPresLinkPPT.Pitchbook.Services
    Public Class PitchbookSlidesInserter : Implements IPitchbookSlidesInserter

        ''' <summary>
        ''' The shown helper implementation saves the file after grouping, which is why grouping
        ''' runs before the file is inserted or opened here.
        ''' </summary>
        Private ReadOnly _pitchbookSlidesHelper As IPitchbookSlidesHelper
        ''' <summary>
        ''' Candidates for placeholder fitting: at most one fitter per placeholder shape type plus
        ''' exactly one with no type as the fallback, or the lookup in
        ''' InsertShapesIntoPlaceholderFromFile throws.
        ''' </summary>
        Private ReadOnly _fitters As IEnumerable(Of IPlaceholderFitter)


        Public Sub New(pitchbookSlidesHelper As IPitchbookSlidesHelper, fitters As IEnumerable(Of IPlaceholderFitter))
            _pitchbookSlidesHelper = pitchbookSlidesHelper
            _fitters = fitters
        End Sub

        ''' <summary>
        ''' Wraps the whole insertion in one undo entry; EndUndo sits in Finally so it runs even on
        ''' early return or error, keeping BeginUndo and EndUndo paired.
        ''' </summary>
        Public Sub InsertSlidesFromFile(filePath As String, options As InsertPitchbookPowerPointSlidesOptions) Implements IPitchbookSlidesInserter.InsertSlidesFromFile
            oDMPPTLib.iPres.BeginUndo()
            Try
                Dim activePresentation As Presentation = SafePPTCalls.TryGetActivePresentation(HostApp)
                If activePresentation Is Nothing Then
                    ' With no active presentation the user is told and the method returns; Finally
                    ' still closes the undo entry.
                    DMMsgBox("", mPL.LocateResultMsg(oDMVBLib.iConst2.dmLocateNoPres, 0, False, "", "", False, "", -1, False, False, False, "", False) & ".", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
                    Return
                End If

                Call InsertSlidesFromFile(activePresentation, filePath, options)
            Catch ex As Exception
                ' Errors are logged, shown to the user and swallowed here, so callers of this overload
                ' never see an insertion failure.
                Logger.LogError(If(options.Placeholder Is Nothing, "Error insert slide from file.", "Error insert tombstones into placeholder."), ex)
                DMMsgBox("", "We were unable to insert the Pitchly slides, please try again.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
            Finally
                ' The undo label follows the same Placeholder test that chose the insertion path.
                oDMPPTLib.iPres.EndUndo(If(options.Placeholder Is Nothing, "Export Slides From File", "Export Tombstones To Placeholder"))
            End Try
        End Sub

        ''' <summary>
        ''' Grouping runs first because it rewrites the file that InsertFromFile or the fitter reads
        ''' next; its outcome is passed on ByRef so a fitter that needs grouped shapes can retry and
        ''' update it.
        ''' </summary>
        Friend Sub InsertSlidesFromFile(activePresentation As Presentation, filePath As String, options As InsertPitchbookPowerPointSlidesOptions)
            Dim rootShapesWereGrouped = False
            If options.ShouldGroupElements Then
                rootShapesWereGrouped = _pitchbookSlidesHelper.TryGroupPitchbookElements(filePath)
            End If

            ' Gives the last selected slide's index, or the slide count when nothing is selected,
            ' so with no selection the slides go at the end.
            Dim startingIndex = GetSlideIndexBySelection(activePresentation)

            If options.Placeholder Is Nothing Then
                ' InsertFromFile places the file's slides after startingIndex, and adding 1 points
                ' at the first inserted slide. Example: slides 1-5 with slide 3 selected gives 3,
                ' the inserted slides start at 4, and slide 4 is then selected.
                activePresentation.Slides.InsertFromFile(filePath, startingIndex)
                startingIndex += 1
            Else
                ' A negative SlideId means no target slide was given, so the selected slide's ID
                ' is written into the options; in an empty presentation the index is 0 and the ID
                ' stays unset.
                If options.Placeholder.SlideId < 0 AndAlso startingIndex > 0 Then
                    options.Placeholder.SlideId = activePresentation.Slides(startingIndex).SlideID
                End If
                InsertShapesIntoPlaceholderFromFile(activePresentation, filePath, options, rootShapesWereGrouped)
            End If

            Try
                ' A failed selection does not fail the insertion, for example an index past the
                ' end when the file had no slides; it is only logged.
                activePresentation.Slides(startingIndex).Select()
            Catch ex As Exception
                Logger.LogDebug("Error selecting inserted slide.", ex, 3)
            End Try

            ' A later regroup for a fitter that succeeds clears this message.
            If options.ShouldGroupElements AndAlso rootShapesWereGrouped = False Then
                DMMsgBox("",
                         "We were unable to group some Elements",
                         MsgBoxStyle.OkOnly,
                         dmPlainCaption,
                         Nothing,
                         0UI)
            End If
        End Sub

        ''' <summary>
        ''' Public entry that returns the new slides; errors from resolving the presentation or the
        ''' target slide propagate to the caller.
        ''' </summary>
        Public Function InsertSlidesFromFile(filePath As String, Optional targetSlideId As String = Nothing, Optional targetPresentationFullName As String = Nothing) As IReadOnlyCollection(Of InsertedSlideInfo) Implements IPitchbookSlidesInserter.InsertSlidesFromFile
            Return InsertSlidesFromFile(ResolveTargetPresentation(targetPresentationFullName), filePath, targetSlideId)
        End Function

        Friend Function InsertSlidesFromFile(activePresentation As Presentation, filePath As String, targetSlideId As String) As IReadOnlyCollection(Of InsertedSlideInfo)
            ' 0 means insert at the front; otherwise this is the target slide's index, so the
            ' slides go right after it.
            Dim insertAfterIndex = ResolveInsertAfterIndex(activePresentation, targetSlideId)
            Dim firstInsertedIndex = insertAfterIndex + 1

            Dim inserted = New List(Of InsertedSlideInfo)()
            Dim slidesBefore = activePresentation.Slides.Count

            activePresentation.Slides.InsertFromFile(filePath, insertAfterIndex)

            ' The change in slide count tells how many slides arrived, and they occupy consecutive
            ' indices from firstInsertedIndex. Example: 10 slides, target at index 3 and a file
            ' with 2 slides: the count goes to 12, the loop runs i = 0..1 and reports indices 4
            ' and 5.
            For i = 0 To (activePresentation.Slides.Count - slidesBefore - 1)
                Dim slide = activePresentation.Slides(firstInsertedIndex + i)
                inserted.Add(New InsertedSlideInfo(slide.SlideID.ToString(), slide.SlideIndex))
            Next

            Return inserted
        End Function

        ''' <summary>
        ''' Unlike InsertFromFile, this keeps each slide's source formatting by copying it from the
        ''' opened file and running the PasteSourceFormatting command in the target window, one
        ''' slide at a time.
        ''' </summary>
        Public Function InsertSlidesFromFileWithSourceFormatting(filePath As String, targetSlideId As String, targetPresentationFullName As String) As IReadOnlyCollection(Of InsertedSlideInfo) Implements IPitchbookSlidesInserter.InsertSlidesFromFileWithSourceFormatting
            Dim activePresentation = ResolveTargetPresentation(targetPresentationFullName)
            Dim insertAfterIndex = ResolveInsertAfterIndex(activePresentation, targetSlideId)

            ' Capture the target's current view slide so it can be restored after the per-slide paste loop.
            Dim originalViewSlideId As Integer? = Nothing
            Try
                ' Reading Windows(1) throws for a presentation with no window; the view restore in
                ' Finally is then skipped.
                originalViewSlideId = CType(activePresentation.Windows(1).View.Slide, Slide).SlideID
            Catch ex As Exception
                Logger.LogDebug("Could not capture original view slide on target; skipping that restore.", ex, 3)
            End Try

            Using restorer = New OriginalSlideSelectionRestorer(HostApp)
                ' Remembered so the presentation the user had active can be reactivated in
                ' Finally, because the paste requires the target to be the active one.
                Dim activeBeforeInsert As Presentation = SafePPTCalls.TryGetActivePresentation(HostApp)

                Dim sourcePresentation As Presentation = Nothing
                Dim inserted = New List(Of InsertedSlideInfo)()
                Try
                    ' --- Open source read-only and without a window so slides can be copied from it. ---
                    sourcePresentation = HostApp.Presentations.Open(filePath, MsoTriState.msoTrue, MsoTriState.msoFalse, MsoTriState.msoFalse)

                    ' ExecuteMso acts on the active window, so the target must be active before
                    ' any paste.
                    activePresentation.Windows(1).Activate()

                    Using inserterRestorer = New OriginalSlideSelectionRestorer(HostApp)
                        Dim sourceSlidesCount = sourcePresentation.Slides.Count
                        ' An insertAfterIndex of 0 comes from an empty targetSlideId; there is no
                        ' slide 0 to select, so the front needs its own path.
                        Dim insertAtBeginning As Boolean = (insertAfterIndex = 0)

                        ' Select the slide the pastes land after; when inserting at the beginning, slide 1 is the anchor.
                        Dim anchorIndex = If(insertAtBeginning, 1, insertAfterIndex)
                        ' A paste lands after the selected slide, so selecting the anchor fixes
                        ' where the first pasted slide goes.
                        activePresentation.Slides(anchorIndex).Select()

                        For i = 1 To sourceSlidesCount
                            ' If another presentation became active, the paste would go to the
                            ' wrong window, so the loop aborts instead.
                            If Not Object.ReferenceEquals(HostApp.ActivePresentation, activePresentation) Then
                                Throw New InvalidOperationException("Active presentation changed mid-insert. This primitive requires the target presentation to stay active for the duration of the call and must not be invoked during concurrent user activity in PowerPoint.")
                            End If

                            Dim targetCountBefore = activePresentation.Slides.Count

                            ' Copy puts the source slide on the clipboard for the paste below; the
                            ' clipboard is cleared in Finally.
                            Call sourcePresentation.Slides(i).Copy()
                            ' The paste and DoEvents run in a delegate handed to
                            ' MainThreadExecutor.SyncExecuteOnNewStaThread; the slide-count check
                            ' right after it relies on the paste having finished when the call
                            ' returns.
                            Call MainThreadExecutor.SyncExecuteOnNewStaThread(
                                Sub()
                                    HostApp.CommandBars.ExecuteMso("PasteSourceFormatting")
                                    System.Windows.Forms.Application.DoEvents()
                                End Sub)

                            Dim targetCountAfter = activePresentation.Slides.Count
                            ' Each copy must add exactly one slide, otherwise the target indices
                            ' computed below would be wrong; the method throws and Finally still
                            ' cleans up.
                            If targetCountAfter <> targetCountBefore + 1 Then
                                Throw New InvalidOperationException($"Expected exactly one slide to be inserted, but slide count changed from {targetCountBefore} to {targetCountAfter}.")
                            End If

                            Dim targetIndex As Integer
                            ' The index math assumes each paste lands right after the previous
                            ' one. Example: insertAfterIndex 3 with three source slides gives 4, 5
                            ' and 6. At the front, the first paste lands at 2 behind the anchor
                            ' and is moved to 1, and later slides are taken at indices 2, 3 and so
                            ' on.
                            If insertAtBeginning AndAlso i = 1 Then
                                ' The first pasted slide lands after the anchor; move it to the front.
                                activePresentation.Slides(2).MoveTo(1)
                                targetIndex = 1
                            Else
                                targetIndex = If(insertAtBeginning, i, insertAfterIndex + i)
                            End If
                            Dim insertedSlide = activePresentation.Slides(targetIndex)
                            inserted.Add(New InsertedSlideInfo(insertedSlide.SlideID.ToString(), insertedSlide.SlideIndex))
                        Next
                    End Using

                    ' The Finally block below runs before the list reaches the caller.
                    Return inserted
                Finally
                    ' Cleanup runs on success and on failure: close the source, clear the
                    ' clipboard, restore the view slide and reactivate the earlier window. Each
                    ' step logs its own error so the later steps still run.
                    If sourcePresentation IsNot Nothing Then
                        Try
                            sourcePresentation.Close()
                        Catch ex As Exception
                            Logger.LogDebug("Error closing source presentation.", ex, 3)
                        End Try
                    End If

                    mPPTDLL.ClearoutClipboard()

                    If originalViewSlideId.HasValue Then
                        Try
                            ' The slide is looked up by ID rather than index because the inserted
                            ' slides have shifted the indexes.
                            Dim originalViewSlide As Slide = SafePPTCalls.TryGetSlideByID(activePresentation.Slides, originalViewSlideId.Value)
                            If originalViewSlide IsNot Nothing Then
                                activePresentation.Windows(1).View.GotoSlide(originalViewSlide.SlideIndex)
                            End If
                        Catch ex As Exception
                            Logger.LogDebug("Error restoring original view slide on target.", ex, 3)
                        End Try
                    End If

                    If activeBeforeInsert IsNot Nothing Then
                        Try
                            activeBeforeInsert.Windows(1).Activate()
                        Catch ex As Exception
                            Logger.LogDebug("Error reactivating original active presentation.", ex, 3)
                        End Try
                    End If
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Resolves the target presentation. When <paramref name="targetPresentationFullName"/> is non-empty, looks up
        ''' an already-open presentation by its full name and throws if it is not currently open. When not provided, falls back to the
        ''' active presentation.
        ''' </summary>
        Private Function ResolveTargetPresentation(targetPresentationFullName As String) As Presentation
            If Not String.IsNullOrEmpty(targetPresentationFullName) Then
                Dim openPresentation As Presentation = oDMPPTLib.iPres.OpenedPresByFullName(targetPresentationFullName)
                If openPresentation Is Nothing Then
                    Throw New PowerPointPresentationNotFoundException()
                End If
                Return openPresentation
            End If

            Dim activePresentation As Presentation = SafePPTCalls.TryGetActivePresentation(HostApp)
            If activePresentation Is Nothing Then
                Throw New PowerPointNoActivePresentationException()
            End If
            Return activePresentation
        End Function

        ''' <summary>
        ''' Resolves where insert should occur and returns the 1-based index after which to place the slides.
        ''' When <paramref name="targetSlideId"/> is null or empty — insert at the beginning (index 0, insertAfterIndex semantics).
        ''' When provided, parses the ID as an Integer and locates the corresponding slide.
        ''' </summary>
        Private Shared Function ResolveInsertAfterIndex(targetPresentation As Presentation, targetSlideId As String) As Integer
            If String.IsNullOrEmpty(targetSlideId) Then
                Return 0
            End If

            Dim parsedId As Integer
            If Not Integer.TryParse(targetSlideId, parsedId) Then
                Throw New ArgumentException($"Invalid slide ID ({targetSlideId}) format.", NameOf(targetSlideId))
            End If

            Dim targetSlide As Slide = SafePPTCalls.TryGetSlideByID(targetPresentation.Slides, parsedId)

            If targetSlide Is Nothing Then
                Throw New PowerPointSlideNotFoundException(parsedId)
            End If

            ' Example: targetSlideId "256" for the slide at position 4 returns 4, so new slides
            ' start at 5; text such as "abc" fails TryParse and throws ArgumentException.
            Return targetSlide.SlideIndex
        End Function

        Private Sub InsertShapesIntoPlaceholderFromFile(activePresentation As Presentation, filePath As String, options As InsertPitchbookPowerPointSlidesOptions, ByRef rootShapesWereGrouped As Boolean)
            If options.Placeholder Is Nothing Then
                Throw New ArgumentNullException("Placeholder")
            End If

            ' The placeholder's slide is found by ID, which the caller may have filled in from the
            ' current selection.
            Dim slide As Slide = SafePPTCalls.TryGetSlideByID(activePresentation.Slides, options.Placeholder.SlideId)

            If slide Is Nothing Then
                Logger.LogError("Error selecting placeholder")
                Return
            End If

            slide.Select()

            Dim placeholderShape = DMPPTLib.iPres.FindShapeInSlide(options.Placeholder.Name, slide)

            ' A missing slide or shape is only logged and the method returns without error, so the
            ' options overload still goes on to select a slide and show its grouping message.
            If placeholderShape Is Nothing Then
                Logger.LogError("Placeholder shape not found.")
                Return
            End If

            Dim sourcePresentation As Presentation = Nothing

            Try
                ' Prefers the single fitter registered for this shape type, else the single
                ' untyped fallback. SingleOrDefault throws if two fitters claim the same type, and
                ' Single throws if there is no fallback or more than one; both throws are caught
                ' below and shown as the generic message.
                Dim fitter = _fitters.SingleOrDefault(Function(x) x.PlaceholderType.HasValue AndAlso x.PlaceholderType.Value = placeholderShape.Type)

                If fitter Is Nothing Then
                    fitter = _fitters.Single(Function(x) x.PlaceholderType Is Nothing)
                End If

                If fitter Is Nothing Then
                    Logger.LogError("Pitchly export to placeholder. Invalid configuration. Can not find any handlers for selected placeholder.")
                    Throw New InvalidOperationException("Pitchly export to placeholder. Invalid configuration. Can not find any handlers for selected placeholder.")
                End If

                ' The fitter needs grouped sources. Grouping is retried only when the earlier
                ' attempt was skipped or failed, and the retry's result goes to Fit.
                If fitter.SourceShapesMustBePreGrouped AndAlso rootShapesWereGrouped = False Then
                    rootShapesWereGrouped = _pitchbookSlidesHelper.TryGroupPitchbookElements(filePath)
                End If

                ' The source is opened without a window; Fit returns pairs that DeletePlaceholders
                ' uses as slide and shape indexes.
                sourcePresentation = HostApp.Presentations.Open(filePath, WithWindow:=MsoTriState.msoFalse)
                Dim resultShapesIds = fitter.Fit(sourcePresentation, activePresentation, slide, placeholderShape, rootShapesWereGrouped)
                If options.ShouldDeletePlaceholder Then
                    DeletePlaceholders(activePresentation, resultShapesIds)
                End If
            Catch ex As Exception
                ' Errors here are swallowed after the message, so the options overload carries on
                ' to select a slide.
                Logger.LogError(Err.Description, ex)

                DMMsgBox("", $"We were unable to insert Pitchly Elements to your placeholder, please try again. If the issue persists, please contact Contoso Support",
                         MsgBoxStyle.OkOnly,
                         dmPlainCaption,
                         Nothing,
                         0UI)
            Finally
                ' The source is saved before closing, so any change made to it during fitting
                ' stays in the file. Its COM reference is then released, and the slide and shape
                ' references are released as well.
                If sourcePresentation IsNot Nothing Then
                    Try
                        sourcePresentation.Save()
                    Catch saveEx As Exception
                        Logger.LogError(Err.Description, saveEx)
                    End Try
                    sourcePresentation.Close()
                    Marshal.ReleaseComObject(sourcePresentation)
                End If

                Marshal.ReleaseComObject(placeholderShape)
                Marshal.ReleaseComObject(slide)
            End Try
        End Sub

        ''' <summary>
        ''' Item1 indexes Slides and Item2 indexes Shapes. An Item2 of zero or less counts as a
        ''' failure without any delete, and the first exception ends the loop; any failure produces
        ''' one message after the loop.
        ''' </summary>
        Private Shared Sub DeletePlaceholders(activePresentation As Presentation, placeholderIds As IEnumerable(Of (Integer, Integer)))
            Dim result As Boolean = True

            Try
                For Each phId In placeholderIds
                    If phId.Item2 > 0 Then
                        activePresentation.Slides(phId.Item1).Shapes(phId.Item2).Delete()
                    Else
                        result = False
                    End If
                Next
            Catch ex As Exception
                Logger.LogError(Err.Description, ex)

                result = False
            End Try

            If result = False Then
                DMMsgBox("", $"We were unable to remove the selected placeholder(s).",
                         MsgBoxStyle.OkOnly,
                         dmPlainCaption,
                         Nothing,
                         0UI)
            End If
        End Sub

        Private Shared Function GetSlideIndexBySelection(activePresentation As Presentation) As Integer
            Dim selectedSlideRange As SlideRange = SafePPTCalls.TryGetSelectedSlideRange(Nothing)

            If selectedSlideRange Is Nothing Then
                Return activePresentation.Slides.Count
            End If

            ' Takes the last slide of the selected range, so with slides 2-4 selected the
            ' insertion goes after slide 4.
            Return SafePPTCalls.TryGetLastSlideInSlideRange(selectedSlideRange).SlideIndex
        End Function

    End Class
End Namespace
