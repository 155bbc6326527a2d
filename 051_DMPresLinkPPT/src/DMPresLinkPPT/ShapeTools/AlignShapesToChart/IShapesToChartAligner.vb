' Aligns shapes to a chart according to options taken from the view model.
Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
Public Interface IShapesToChartAligner

    Sub AlignBy(options As AlignShapesOptionsViewModel)

End Interface
End Namespace
