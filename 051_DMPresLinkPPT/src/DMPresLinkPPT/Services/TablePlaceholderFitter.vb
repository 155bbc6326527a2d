' Fills a table placeholder with the shapes of a source presentation and spreads them over extra
' slides when the table runs out of cells. Fit builds a filling template describing the table,
' collects all source shapes, sorts them in left-to-right reading order and splits them into
' per-table batches. InsertShapesIntoTable then copies each batch's shapes through the clipboard
' and lets the template move them into cells. This fitter asks for source shapes to be grouped
' beforehand, and it passes the rootShapesWereGrouped flag on to the cell placement.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports DMUtilities
Imports DMUtilities.Models
Imports DMPresLinkPPT.Interfaces
Imports DMPresLinkPPT.Extensions
Imports EvtaTra.Utilities
Namespace DMPresLinkPPT.Services
    Partial Public Class TablePlaceholderFitter
        Implements IPlaceholderFitter

        Public ReadOnly Property PlaceholderType As MsoShapeType? Implements IPlaceholderFitter.PlaceholderType
            Get
                Return MsoShapeType.msoTable
            End Get
        End Property

        Public ReadOnly Property SourceShapesMustBePreGrouped As Boolean _
            Implements IPlaceholderFitter.SourceShapesMustBePreGrouped
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Splits the source shapes, in reading order, into batches of as many shapes as the table
        ''' has free cells; the first batch fills the given table, each later one a copy of it on a
        ''' new slide right after the previous one, as the simple fitter does with slides.
        ''' </summary>
        Public Function Fit(sourcePresentation As PowerPoint.Presentation, targetPresentation As PowerPoint.Presentation, targetSlide As PowerPoint.Slide, targetPlaceholder As PowerPoint.Shape, rootShapesWereGrouped As Boolean) As IEnumerable(Of (Integer, Integer)) Implements IPlaceholderFitter.Fit
            Dim filledTargets As New List(Of (Integer, Integer))
            ' The template describes this table only; each duplicated table below gets its own.
            Dim fillingTemplate As PowerPointTableFillingTemplate = New PowerPointTableFillingTemplateBuilder().Build(targetPlaceholder.Table)
            Dim tablePlaceholders = New SourceShapeRangeBuilder().GetAllSourceShapes(sourcePresentation).SortAllSourceShapes(AddressOf ShapeTools.ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes).Build(fillingTemplate.AvailablePlaceholders)

            ' With no batches the loop does not run, an empty list is returned and the given table
            ' stays unfilled.
            For i As Integer = 0 To tablePlaceholders.Count - 1
                If i > 0 Then
                    targetSlide = BelreVo.Utilities.Office.PowerPoint.Extensions.AddBlankSlideWithPlaceholder(targetPresentation, targetSlide.SlideIndex + 1, targetPlaceholder, AddressOf ShapeTools.ShapeToolsUtilities.DuplicateShapeOnSlide)
                    ' The duplicated table is taken to be the last shape on the new slide.
                    targetPlaceholder = targetSlide.Shapes(targetSlide.Shapes.Count)
                    fillingTemplate = New PowerPointTableFillingTemplateBuilder().Build(targetPlaceholder.Table)
                End If
                filledTargets.Add((targetSlide.SlideIndex, targetSlide.FindShapeIndex(targetPlaceholder.Id)))
                InsertShapesIntoTable(sourcePresentation, targetSlide, targetPlaceholder, fillingTemplate, tablePlaceholders(i), rootShapesWereGrouped)
            Next

            Return filledTargets
        End Function

        Private Shared Sub InsertShapesIntoTable(sourcePresentation As PowerPoint.Presentation, targetSlide As PowerPoint.Slide, targetPlaceholder As PowerPoint.Shape, fillingTemplate As PowerPointTableFillingTemplate, targetTablePlaceHolder As Models.TablePlaceholder, rootShapesWereGrouped As Boolean)
            ' Created once per table, starting at (1, 1), and handed to every MoveShapesIntoCells
            ' call for this table.
            Dim initialShapePosition As New Models.Position(1, 1)

            For Each sourceCellPlaceholder As Models.SingleSourceSlideCellsPlaceholder In targetTablePlaceHolder
                ' Each entry names one source slide and the ids of its shapes that belong to this
                ' table; when no range comes back, that slide is skipped.
                Dim sourceShapesOnSlide As PowerPoint.ShapeRange = DMPPTLib.SafePPTCalls.GetShapeRangeByIds(sourcePresentation.Slides(sourceCellPlaceholder.SlideIndex), sourceCellPlaceholder.ShapeIds.ToArray)

                If sourceShapesOnSlide IsNot Nothing Then
                    sourceShapesOnSlide.Copy()

                    Dim insertedShapeRange As PowerPoint.ShapeRange = targetSlide.Shapes.PasteSpecial(PowerPoint.PpPasteDataType.ppPasteShape)
                    ' Cleared straight after the paste, before the shapes are moved.
                    ClearoutClipboard()

                    fillingTemplate.MoveShapesIntoCells(rootShapesWereGrouped, targetPlaceholder.Table, insertedShapeRange, initialShapePosition, AddressOf ShapeTools.ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes, AddressOf DMPresLinkPPT.ShapeTools.AlignShapesToTable.Operation.CenterShapeOverShape)

                    If Marshal.IsComObject(sourceShapesOnSlide) Then
                        Marshal.ReleaseComObject(insertedShapeRange)
                    End If
                    If Marshal.IsComObject(sourceShapesOnSlide) Then
                        Marshal.ReleaseComObject(sourceShapesOnSlide)
                    End If
                End If
            Next

        End Sub
    End Class

End Namespace
