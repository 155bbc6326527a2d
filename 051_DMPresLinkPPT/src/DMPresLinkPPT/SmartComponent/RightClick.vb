' Carries out the menu action that replaces the selected smart component with another entry. The
' JSON tag is parsed into a MenuInfo, and the selection is turned into smart component shapes,
' which are then retagged. The new shapes are selected and the pitchbook global is asked to
' update. Saved widths are then applied across the active slide, and the component shapes are
' selected again.
Imports System.Collections.Generic
Imports DMInterfaces.Pitchbook
Imports BelreVo.Utilities.Office.OiRemote.Interfaces
Imports DMPresLinkPPT.SmartComponent.Interfaces
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Office.SmartComponent
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.SmartComponent
    Public Class RightClick
        Private _globalPresLinkPpt As IDMPreslinkPptPitchbookiGlobal
        Private _globalShapeTagger As IShapeTagger
        Private _globalGetActiveSlide As IGetActiveSlide
        Private _process As IShapesProcessor
        Private _getSelected As ISelectedShapes

        ''' <summary>
        ''' Tags and reads the shapes of the given PowerPoint through one tagger.
        ''' </summary>
        Public Sub New(iGlobal As IDMPreslinkPptPitchbookiGlobal, hostApp As PowerPoint.Application)
            ' Two separate ShapeTagger instances are built over the same host: one does the direct
            ' tagging, the other sits inside SmartComponentData for the processor's lookups.
            Me.New(iGlobal, New BelreVo.Utilities.Office.OiRemote.PowerPoint.ShapeTagger(hostApp), New GGetActiveSlide(),
                   New ShapesProcessor(New SmartComponentData(New BelreVo.Utilities.Office.OiRemote.PowerPoint.ShapeTagger(hostApp))), New SelectedShapes())
        End Sub

        Public Sub New(iGlobal As IDMPreslinkPptPitchbookiGlobal, tagger As IShapeTagger,
            getSlide As IGetActiveSlide, process As IShapesProcessor, getSelected As ISelectedShapes)
            _globalPresLinkPpt = iGlobal
            _globalShapeTagger = tagger
            _globalGetActiveSlide = getSlide
            _process = process
            _getSelected = getSelected
        End Sub

        Public Sub ReplaceSmartComponent(vTag As String)
            Try
                ' Parsing runs before any host call, so a malformed tag fails before the slide is
                ' touched.
                Dim info As MenuInfo = MenuInfo.FromJson(vTag)
                Dim shapes As PowerPoint.Shape() = _getSelected.GetSelectedShapes()
                Dim activeSlide As PowerPoint.Slide = _globalGetActiveSlide.GetActiveSlide()
                ' With no active slide, the method returns quietly and nothing is changed.
                If activeSlide Is Nothing Then
                    Return
                End If
                shapes = _process.ConvertTitleShapesToSmartComponentShapes(shapes)
                ' A Nothing selection has already become an empty array, so in that case no
                ' tagging happens and the new-shape list is empty.
                Dim newShapes As IEnumerable(Of PowerPoint.Shape) = _process.AddTagsToSmartComponentShapesReturningNewShapes(_globalShapeTagger, shapes, info.TagName)
                ' UpdateShape takes no arguments. The newly tagged shapes are made the selection
                ' immediately before it runs.
                _process.SelectShapes(newShapes)
                _globalPresLinkPpt.UpdateShape()
                ' The whole active slide is scanned, not just the new shapes, so any shape on it
                ' holding a saved width is resized here.
                Dim finalShapes As IEnumerable(Of PowerPoint.Shape) = _process.ApplySavedWidth(activeSlide.Shapes)
                _process.SelectSmartComponentShapes(finalShapes)
            Catch ex As Exception
                Logger.LogError("Error replacing smart component", ex)
                ' Rethrown after logging, so the caller still sees the failure.
                Throw
            End Try
        End Sub


    End Class
End Namespace
