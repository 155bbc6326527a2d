Imports EvtaTra.Models
Imports DMPresLinkPPT.ShapeTools.AlignShapes
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports System.Collections.Generic
Imports DMPresLinkPPT.ShapeTools.AlignShapesToChart

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart

    ''' <summary>
    ''' Builds the align-to-chart window for one chart shape and a set of shapes, then shows it
    ''' modally. The chart type is read first, so a shape that is not a supported chart throws
    ''' before any window is created. Each launch gets a fresh controller, aligner, options model
    ''' and view model.
    ''' </summary>
    Public Module AlignToChartViewLauncher

        Public Sub Launch(shape As PowerPoint.Shape, shapesToAlign As IEnumerable(Of PowerPoint.Shape))
            CreateView(shape, shapesToAlign).Show(FormShowConstants.Modal)
        End Sub

        Private Function CreateView(shape As PowerPoint.Shape,
                                    selectedShapes As IEnumerable(Of PowerPoint.Shape)) As AlignToChartView

            ' GetChartType throws AlignShapesToChartException for a non-chart or an unsupported
            ' chart type, which ends the launch before any window exists.
            Dim chartType As AlignShapesToChartSupportedChartTypes = ShapesToChartAlignmentController.GetChartType(shape)
            Dim alignShapesOptions As New AlignShapesOptionsViewModel(shape, selectedShapes, chartType)
            Return New AlignToChartView(New AlignToChartViewModel(New ShapesToChartAlignmentController,
                                                                    New ShapesAligner,
                                                                    alignShapesOptions))

        End Function

    End Module
End Namespace
