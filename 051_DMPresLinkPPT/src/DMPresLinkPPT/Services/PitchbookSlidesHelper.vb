' Groups each slide's root shapes in a presentation file with the shapes they include, before that
' file is inserted elsewhere. The path-based method refuses a file that is already open, and it
' reuses a presentation already open in PowerPoint or else opens one without a window. It then
' calls the presentation-based method and finally saves and closes the file. The
' presentation-based method groups each root shape with its included shapes by shape ID, collects
' shapes whose grouping threw and glow-highlights them; any failure makes the result False. A
' lazily created shared Instance is also offered.
Imports System.Windows.Forms
Imports DMPresLinkPPT.Extensions
Imports DMPresLinkPPT.ShapeTools
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports BelreVo.Office.Productivity.Core.Interfaces
Imports DMPPTLib
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports DMVBLibB.iScreen

Namespace DMPresLinkPPT.Services
    Public Class PitchbookSlidesHelper : Implements IPitchbookSlidesHelper

        ''' <summary>
        ''' Lazy(Of T) in its default mode creates the instance once on first access, even with
        ''' concurrent callers.
        ''' </summary>
        Private Shared ReadOnly LazyInstance As Lazy(Of PitchbookSlidesHelper) = New Lazy(Of PitchbookSlidesHelper)(Function() New PitchbookSlidesHelper())

        Public Shared ReadOnly Property Instance As PitchbookSlidesHelper
            Get
                Return LazyInstance.Value
            End Get
        End Property

        ''' <summary>
        ''' Forces all root shapes of pptx file into a group
        ''' </summary>
        ''' <param name="pptxFilePath">Full path of the pptx file with slides</param>
        Public Function TryGroupPitchbookElements(pptxFilePath As String) As Boolean Implements IPitchbookSlidesHelper.TryGroupPitchbookElements
            ' Returns False before opening anything, so a caller that shows its own grouping
            ' message will show it after this one.
            If iFile.IsFileAlreadyOpen(pptxFilePath) Then
                'Pitchbook is expected to generate these files in a new folder every time
                DMMsgBox("",
                         "We were unable to group elements." & vbCrLf & "Pitchbook exported file is in use by another process.",
                         MsgBoxStyle.OkOnly,
                         dmPlainCaption,
                         Nothing,
                         0UI)

                Return False
            End If

            Dim result = True
            Dim targetPresentation As Presentation = Nothing

            Try
                ' Reuses the presentation if it is already open in this PowerPoint instance;
                ' otherwise it is opened without a window.
                targetPresentation = oDMPPTLib.iPres.OpenedPresByFullName(pptxFilePath)

                If targetPresentation Is Nothing Then
                    targetPresentation = HostApp.Presentations.Open(pptxFilePath, WithWindow:=MsoTriState.msoFalse)
                End If

                ' The grouped result is saved in Finally before the value is returned.
                result = TryGroupPitchbookElements(targetPresentation)
            Catch ex As Exception
                result = False
                Logger.LogError(Err.Description, ex)
            Finally
                ' Saving puts the grouping into the file that is read next. Closing happens in
                ' every case, including a presentation that was open before the call, and a failed
                ' save makes the result False.
                If targetPresentation IsNot Nothing Then
                    Try
                        targetPresentation.Save()
                    Catch saveEx As Exception
                        result = False
                        Logger.LogError(Err.Description, saveEx)
                    Finally
                        targetPresentation.Close()
                    End Try
                End If
            End Try

            ' result is False if grouping, saving or an earlier step failed.
            Return result
        End Function

        ''' <summary>
        ''' Root shapes with no included shapes are left alone. Example: a root shape that includes
        ''' two others is grouped with them by their three IDs. A throw for one root shape only
        ''' records that shape, so other shapes and slides are still grouped.
        ''' </summary>
        Friend Function TryGroupPitchbookElements(presentation As Presentation) As Boolean
            Dim result = True

            Dim failedShapes As New List(Of Shape)

            If presentation Is Nothing Then
                Throw New ArgumentNullException(NameOf(presentation))
            End If

            Try
                For Each slide As Slide In presentation.Slides
                    ' Root shapes are listed once per slide, before any grouping happens on that
                    ' slide.
                    Dim rootShapes As IEnumerable(Of Shape) = slide.Shapes.GetAllRootShapes()

                    For Each rootShape In rootShapes
                        Try
                            Dim shapesToGroup = rootShape.GetIncludedShapes(slide.Shapes).ToArray()

                            If shapesToGroup.Any() Then
                                Dim allRootShapes = New List(Of Shape)(shapesToGroup)
                                allRootShapes.Add(rootShape)

                                Dim shapeIds = allRootShapes.Select(Function(s) s.Id).ToArray()
                                ShapeToolsUtilities.GroupShapeByIds(slide, shapeIds, Nothing)
                            End If
                        Catch ex As Exception
                            failedShapes.Add(rootShape)
                        End Try
                    Next
                Next
            Catch ex As Exception
                Logger.LogError(Err.Description, ex)
                result = False
            Finally
                If failedShapes.Any() Then
                    ' Marking the failed shapes happens in Finally, so it also runs when the slide
                    ' loop itself threw.
                    ShapesGlowHighlighter.Highlight(failedShapes, System.Drawing.Color.YellowGreen, 5.0F, 0.0F)
                    result = False
                End If
            End Try

            Return result
        End Function

    End Class
End Namespace
