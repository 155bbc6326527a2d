' Remembers which slides were selected when it is created and reselects them when disposed. The
' constructor stores each selected slide's SlideID instead of its position. OnDispose turns those
' IDs back into current indexes through SafePPTCalls.TryGetSlideByID and selects that range.
Imports System.Collections.Generic
Imports EvtaTra
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

Namespace DMPPTLib
Public Class OriginalSlideSelectionRestorer
    Inherits DisposableBase

    Private ReadOnly _presentation As PowerPoint.Presentation
    ''' <summary>
    ''' SlideIDs stay fixed when slides are reordered. For example, IDs 257 and 259 at positions 2
    ''' and 4 resolve to positions 3 and 5 after one slide is inserted in front of them.
    ''' </summary>
    Private ReadOnly _slideIds As List(Of Integer)


    Public Sub New(ByVal vApp As PowerPoint.Application)
        ' Map SlideIDs of Original Selection
        _slideIds = New List(Of Integer)
        Try
            If vApp Is Nothing Then
                Logger.LogError("Application object passed in is null")
            Else
                _presentation = vApp.ActivePresentation
                ' If reading the window selection fails from here on, _presentation is already set
                ' but the ID list may be empty or partial. OnDispose then skips the restore or
                ' restores only what was recorded.
                Dim slideRange = vApp.ActiveWindow.Selection.SlideRange
                For Each slide As PowerPoint.Slide In slideRange
                    _slideIds.Add(slide.SlideID)
                Next
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Function GetSlideIndexesFromSlideIds() As List(Of Integer)
        Try
            Dim slides = _presentation.Slides
            Dim slideArray As New List(Of Integer)

            For Each slideID In _slideIds
                Dim slide = SafePPTCalls.TryGetSlideByID(slides, slideID)
                ' Slides deleted since construction come back as Nothing and are dropped, so the
                ' restored range can be smaller than the original one.
                If slide IsNot Nothing Then slideArray.Add(slide.SlideIndex)
            Next
            Return slideArray
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub OnDispose()
        Try
            If _presentation Is Nothing OrElse _slideIds.Count = 0 Then
                Return
            End If
            Dim slideIndexes = GetSlideIndexesFromSlideIds()
            If slideIndexes IsNot Nothing AndAlso slideIndexes.Count > 0 Then _
                _presentation.Slides.Range(slideIndexes.ToArray()).Select()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub
End Class
End Namespace
