' An exception that carries only a message, with no inner exception.
Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class AlignShapesToChartException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
