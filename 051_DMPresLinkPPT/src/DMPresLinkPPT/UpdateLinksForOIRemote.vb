' Refreshes links for shapes that a remote caller identifies by id, and reports which shapes could
' not be found or refreshed. Requested ids are matched against shapes on the active slide, the
' matches are selected in PowerPoint, and the link items are built from that selection by the
' injected iGlobal. Shape ids are captured before UpdateLinkItems runs, so its results can be
' mapped back to shapes afterwards. Any exception becomes an error result instead of escaping to
' the caller.
Imports DMVBLibB
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Office
Imports BelreVo.Interop.OfficeProgressMeter
Imports BelreVo.Utilities.Office.PowerPoint
Imports System.Runtime.InteropServices
Imports DMPPTLib
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core


Namespace DMPresLinkPPT
    Public Class UpdateLinksForOIRemote
        Implements IUpdateLinksForOIRemote

        ''' <summary>
        ''' Used only to turn the current PowerPoint selection into link items.
        ''' </summary>
        Private iGlobalInstance As iGlobal

        Public Function UpdateLinkItemsForOIRemote(shapes() As ShapeRef, options As RefreshShapeLinksOptions) As RefreshShapeLinksResult Implements IUpdateLinksForOIRemote.UpdateLinkItemsForOIRemote
            Try
                ' Get the pp shapes based on the shapeRef's passed in
                Dim ppShapesAndNotFoundShapeRefs = GetPowerPointShapes(shapes)
                Dim ppShapes = ppShapesAndNotFoundShapeRefs.Item1
                Dim ppShapesNotFound = ppShapesAndNotFoundShapeRefs.Item2
                ' When no requested id matches a shape on the active slide, nothing is refreshed
                ' and every supplied ref is reported as not found.
                If ppShapes.Count = 0 Then
                    Return SetUnableToFindSuppliedShapes(shapes)
                End If
                ' Convert pp shapes to clinkitems so that we can refresh them
                ' (pass in the clinkitems PP shape, we do not maintain this relationship)
                Dim clinkItems = ConvertShapesTocLinkItems(ppShapes)
                ' The matched shapes may carry no links. In that case every supplied ref is
                ' reported as not found as well, including the matched ones.
                If clinkItems.Count() = 0 Then
                    Return SetUnableToFindSuppliedShapes(shapes)
                End If
                ' Each link item's shape Id, taken before the update, which may replace the shape
                Dim linkShapeIds = clinkItems.Cast(Of cLinkItem).Select(Function(l) l.Shape.Id).ToList()
                ' Update the link items
                Dim results As Object
                ' The results array is read later by index alongside linkShapeIds, one locate code
                ' per link item.
                UpdateLinkItems(clinkItems, DBNull.Value, False, False, options.Silent, results, False)
                Return FillInResultsFollowingRefresh(shapes, ppShapes, linkShapeIds, results, ppShapesNotFound, options)
            Catch ex As Exception
                Logger.LogError("Failed to update shape links for OI remote", ex)
                ' Whatever failed, the error is reported against the first supplied ShapeRef only.
                Return CreateResultForException(ex, shapes)
            End Try
        End Function

        Public Sub New(iGlobal As iGlobal)
            iGlobalInstance = iGlobal
        End Sub

        ''' <summary>
        ''' If shapes is empty, shapes(0) throws, and the inner handler returns an error result with
        ''' no entries.
        ''' </summary>
        Private Function CreateResultForException(ex As Exception, shapes() As ShapeRef) As RefreshShapeLinksResult
            Try
                Dim result = New RefreshShapeLinksResult With {
                    .Error = True,
                    .FailedRefreshes = {
                        New FailedRefreshShapeLink() With {
                            .ShapeRef = shapes(0),
                            .ErrorMessage = ex.Message,
                            .ErrorCode = ex.HResult.ToString()
                        }
                    }
                }
                Return result
            Catch e As Exception
                Logger.LogError("Failed to create result for exception", e)
                Return New RefreshShapeLinksResult With {
                    .Error = True,
                    .FailedRefreshes = Array.Empty(Of FailedRefreshShapeLink)
                }
            End Try
        End Function

        ''' <summary>
        ''' Pairs a requested ShapeRef with the slide shape whose id matched it.
        ''' </summary>
        Private Class ShapeRefLinks
            Public shapeRef As ShapeRef
            Public cLink As cLinkItem
            Public shape As Shape
        End Class

        Private Function GetPowerPointShapes(shapes() As ShapeRef) As Tuple(Of List(Of ShapeRefLinks), List(Of ShapeRef))
            Dim ppShapes = New List(Of ShapeRefLinks)
            Dim shapesNotFound As New List(Of ShapeRef)
            Dim powerPointShapeSelector = New PowerPointShapeSelector
            Dim activeSlide As Slide = DMPPTLib.iPres.ActiveSlide(HostApp.ActivePresentation)
            ' Shows the active slide in the window so the later Shape.Select calls work on shapes
            ' that are in view.
            HostApp.ActiveWindow.View.GotoSlide(activeSlide.SlideIndex)
            For Each ppShape As Shape In activeSlide.Shapes
                ' CInt on the ref id throws for a non-numeric id, and the outer handler catches
                ' it. If two refs share an id, only the first one is matched.
                Dim foundShapeRef = shapes.Where(Function(s) CInt(s.Id) = ppShape.Id).FirstOrDefault()
                If foundShapeRef IsNot Nothing Then
                    Dim ppLink = New ShapeRefLinks
                    ppLink.shapeRef = foundShapeRef
                    ppLink.shape = ppShape
                    ppShapes.Add(ppLink)
                End If
            Next
            ' Refs are compared as objects, so a second ref with an already matched id also ends
            ' up here as not found.
            shapesNotFound.AddRange(shapes.Where(Function(s) Not (ppShapes.Select(Function(l) l.shapeRef)).Contains(s)).ToList)
            Return Tuple.Create(ppShapes, shapesNotFound)
        End Function

        Private Function ConvertShapesTocLinkItems(shapes As IEnumerable(Of ShapeRefLinks)) As iCollection
            Dim first = True
            For Each shape In shapes
                Try
                    ' The first shape replaces the current selection and later shapes are added to
                    ' it. If selecting the first shape fails, first stays True, so the next shape
                    ' starts a fresh selection.
                    shape.shape.Select(If(first, MsoTriState.msoTrue, MsoTriState.msoFalse))
                    first = False
                Catch ex As Exception
                    Logger.LogError("Failed to select shape", ex)
                End Try
            Next
            ' Builds the link items from whatever is selected now, which is why the selection loop
            ' must run first.
            Return iGlobalInstance.InitSelLinkItems(True, True, True, False, False, False, False)
        End Function

        Private Function GetFailedToFindShapeError(shape As ShapeRef) As FailedRefreshShapeLink
            Return New FailedRefreshShapeLink With {
                .ShapeRef = shape,
                .ErrorMessage = "Failed to find supplied shape",
                .ErrorCode = String.Empty
            }
        End Function

        Private Function SetUnableToFindSuppliedShapes(shapes() As ShapeRef) As RefreshShapeLinksResult
            Dim result As New RefreshShapeLinksResult With {.Error = True}
            Dim failedRefreshShapeLinks As New List(Of FailedRefreshShapeLink)
            For Each shape In shapes
                failedRefreshShapeLinks.Add(GetFailedToFindShapeError(shape))
            Next
            result.FailedRefreshes = failedRefreshShapeLinks.ToArray
            Return result
        End Function

        Private Function FillInResultsFollowingRefresh(shapes As ShapeRef(), ppShapes As IEnumerable(Of ShapeRefLinks), linkShapeIds As IList(Of Integer), results As Object(), shapesNotFound As IEnumerable(Of ShapeRef), options As RefreshShapeLinksOptions) As RefreshShapeLinksResult
            Dim result As New RefreshShapeLinksResult
            Dim constants As New iVBLibConst2
            Dim failedRefreshes = New List(Of FailedRefreshShapeLink)
            ' In non-silent mode only missing shapes are reported, so refresh failures produce no
            ' entries.
            If options.Silent Then
                For Each ppLinks In ppShapes
                    ' Results are read by link item, in the order of linkShapeIds; a shape reports
                    ' the first failure among its own link items, and a shape without any reports
                    ' none. Per-shape refresh failures are only checked in silent mode; otherwise
                    ' only shapes that were not found are reported.
                    For index As Integer = 0 To linkShapeIds.Count - 1
                        If linkShapeIds(index) <> CInt(ppLinks.shapeRef.Id) Then Continue For
                        ' A code other than dmLocateOK counts as a failure. Exit For keeps the
                        ' result to one entry per shape.
                        If (results(index) IsNot Nothing And CInt(results(index)) <> constants.dmLocateOK) Then
                            Dim failed As New FailedRefreshShapeLink
                            failed.ShapeRef = ppLinks.shapeRef
                            ' Turns the numeric locate code into readable text. ErrorCode keeps
                            ' the raw number.
                            failed.ErrorMessage = LocateResultMsg(CInt(results(index)), 0, False, "", "", False, "", -1, False, False, False, "", False)
                            failed.ErrorCode = results(index).ToString()
                            failedRefreshes.Add(failed)
                            Exit For
                        End If
                    Next
                Next
            End If
            ' Missing shapes are added after the refresh failures.
            For Each sNotFound In shapesNotFound
                failedRefreshes.Add(GetFailedToFindShapeError(sNotFound))
            Next
            ' Error is set only when at least one failure, of either kind, was recorded.
            result.Error = failedRefreshes.Count > 0
            result.FailedRefreshes = failedRefreshes.ToArray()
            Return result
        End Function
    End Class
End Namespace
