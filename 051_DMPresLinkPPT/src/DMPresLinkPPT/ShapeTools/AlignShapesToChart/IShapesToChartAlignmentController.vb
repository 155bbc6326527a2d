' Entry point that carries out shape-to-chart alignment from the view model options.
Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
Public Interface IShapesToChartAlignmentController

    Sub AlignShapes(options As AlignShapesOptionsViewModel)

End Interface
End Namespace
