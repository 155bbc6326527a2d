' Decides how shapes are aligned to a chart shape and reports that chart's type and length. A
' shape is either a native PowerPoint chart, whose type and series are read directly, or a picture
' whose chart details come from XML stored in a shape tag. The chart type must be in the column or
' bar list; that list picks a column or bar aligner for the chart or picture form. For a picture
' whose type reads as 0, the link is updated once and the lookup is retried with refreshing turned
' off.
Imports DMLinkLib.LinkTools
Imports DMPPTLib.DMPresLink
Imports DMPresLinkPPT.ShapeTools
Imports DMPresLinkPPT.ShapeTools.AlignShapes
Imports DMUtilities.ExtensionMethods
Imports DMUtilities.Models
Imports DMVBLibB
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart

    Public Class ShapesToChartAlignmentController
        Implements IShapesToChartAlignmentController

        ''' <summary>
        ''' Only clustered, stacked and 100% stacked column types count as column charts. Every
        ''' other chart type is rejected with NotASupportedChartErrorMessage.
        ''' </summary>
        Friend Shared SupportedColumnCharts As New List(Of XlChartType) _
            From {XlChartType.xlColumnClustered, _
                  XlChartType.xlColumnStacked, _
                  XlChartType.xlColumnStacked100}

        ''' <summary>
        ''' The same three variants are accepted for horizontal bar charts.
        ''' </summary>
        Friend Shared SupportedBarCharts As New List(Of XlChartType) _
            From {XlChartType.xlBarClustered, _
                  XlChartType.xlBarStacked, _
                  XlChartType.xlBarStacked100}


        ''' <summary>
        ''' These messages are carried by AlignShapesToChartException; the messages tell the user to
        ''' open the link source, refresh the chart, or use a supported chart.
        ''' </summary>
        Friend Const LinkIssueErrorMessage As String =
            "Please open the Excel Link source file and try this operation again."
        Friend Const ExcelIssueErrorMessage As String =
            "Please refresh the chart and try using this feature again."
        Friend Const NotAChartErrorMessage As String =
            "This feature only supports PowerPoint charts or BelreVo Presentation Linked charts from Excel."
        Friend Const NotASupportedChartErrorMessage As String =
            "This feature is only supported with 2D column or bar charts."


        ''' <summary>
        ''' The aligner is chosen from the chart shape in the options, and it then receives the
        ''' whole options object.
        ''' </summary>
        Public Sub AlignShapes(options As AlignShapesOptionsViewModel) Implements IShapesToChartAlignmentController.AlignShapes
            GetChartAligner(options.ChartShape).AlignBy(options)
        End Sub

        ''' <summary>
        ''' A native chart is checked before a picture, so a shape with a chart is never treated as
        ''' a picture. ByRef lets a shape re-fetched during a link refresh replace the caller's
        ''' reference.
        ''' </summary>
        Friend Shared Function GetChartAligner(ByRef shape As PowerPoint.Shape) As IShapesToChartAligner
            If shape.HasChart = MsoTriState.msoTrue Then
                Return GetRealChartAligner(shape)
            ElseIf shape.Type = MsoShapeType.msoPicture Then
                ' True allows one link refresh and retry if the picture's chart type cannot be
                ' read.
                Return GetChartAsPicturePictureAligner(shape, True)
            Else
                Throw New AlignShapesToChartException(NotAChartErrorMessage)
            End If
        End Function

        Private Shared Function GetRealChartAligner(shape As PowerPoint.Shape) As IShapesToChartAligner
            Dim chartType As XlChartType = shape.Chart.ChartType
            If SupportedColumnCharts.Contains(chartType) Then
                Return New ShapesToVerticalColumnChartAligner
            ElseIf SupportedBarCharts.Contains(chartType) Then
                Return New ShapesToHorizontalBarChartAligner
            Else
                Throw New AlignShapesToChartException(NotASupportedChartErrorMessage)
            End If
        End Function

        Private Shared Function GetChartAsPicturePictureAligner(ByRef shape As PowerPoint.Shape,
                                                                Optional canRefreshLinks As Boolean = False) As IShapesToChartAligner
            ' A picture's chart type is read from the tag-stored landmark and cast to XlChartType.
            ' A missing tag throws inside GetSourceLandmark.
            Dim chartType As XlChartType = CType(GetSourceLandmark(shape).ChartType, XlChartType)
            If SupportedColumnCharts.Contains(chartType) Then
                Return New ShapesToVerticalColumnPictureAligner

            ElseIf SupportedBarCharts.Contains(chartType) Then
                Return New ShapesToHorizontalBarPictureAligner

            ElseIf chartType = 0 Then
                ' The chart type could not be read from the Chart Link Info
                ' Retry once after updating the shape link
                If Not canRefreshLinks Then
                    Throw New AlignShapesToChartException(NotAChartErrorMessage)
                End If
                ' The update result chooses the outcome: success retries, an Excel-closed result
                ' asks for a refresh, and any other result asks the user to open the link source.
                Dim br As Integer = cShapeLink.TryUpdateShapeLink(shape)
                If br = mDOM.oDMVBLib.iConst2.dmLocateOK Then
                    ' After the link update, the shape is taken again from the current selection
                    ' before the type is read a second time.
                    shape = DMPPTLib.SafePPTCalls.TryGetFirstSelectedShape()
                    Return GetChartAsPicturePictureAligner(shape, False)
                ElseIf br = mDOM.oDMVBLib.iConst2.dmLocateXLClosed Then
                    Throw New AlignShapesToChartException(ExcelIssueErrorMessage)
                Else
                    Throw New AlignShapesToChartException(LinkIssueErrorMessage)
                End If

            Else
                Throw New AlignShapesToChartException(NotASupportedChartErrorMessage)
            End If
        End Function

        ''' <summary>
        ''' An untagged picture returns an empty string for the tag and is rejected as not a chart.
        ''' Otherwise the tag's XML is loaded into a new iSrcLM.
        ''' </summary>
        Public Shared Function GetSourceLandmark(shape As PowerPoint.Shape) As iSrcLM
            Dim chartLandmarkXml As String = shape.Tags("DMSoftTag")
            If chartLandmarkXml = "" Then
                Throw New AlignShapesToChartException(NotAChartErrorMessage)
            End If
            Dim chartLandmark As New iSrcLM
            chartLandmark.LoadXML(chartLandmarkXml)
            Return chartLandmark
        End Function

        ''' <summary>
        ''' Only the first series is read. Example: a chart with 5 category labels returns 5.
        ''' </summary>
        Public Shared Function FindLengthOfPPTSeriesXValues(chart As PowerPoint.Chart) As Integer
            ' Typecast to Array to grab the length
            Return CType(CType(chart.SeriesCollection(1), PowerPoint.Series).XValues, Array).Length
        End Function


        ''' <summary>
        ''' Unlike GetChartAligner, this never refreshes links. A picture whose stored type is 0
        ''' matches neither list and throws NotASupportedChartErrorMessage.
        ''' </summary>
        Public Shared Function GetChartType(shape As PowerPoint.Shape) _
            As AlignShapesToChartSupportedChartTypes
            Dim chartType As XlChartType
            If shape.HasChart = MsoTriState.msoTrue Then
                chartType = shape.Chart.ChartType
            ElseIf shape.Type = MsoShapeType.msoPicture Then
                chartType = CType(GetSourceLandmark(shape).ChartType, XlChartType)
            Else
                Throw New AlignShapesToChartException(NotAChartErrorMessage)
            End If
            If SupportedColumnCharts.Contains(chartType) Then
                Return AlignShapesToChartSupportedChartTypes.Column
            ElseIf SupportedBarCharts.Contains(chartType) Then
                Return AlignShapesToChartSupportedChartTypes.Bar
            Else
                Throw New AlignShapesToChartException(NotASupportedChartErrorMessage)
            End If
        End Function

        ''' <summary>
        ''' The length counts categories: for a native chart, the X values of its first series; for
        ''' a picture, the position rates stored in its landmark. Any other shape throws.
        ''' </summary>
        Public Shared Function GetChartLength(shape As PowerPoint.Shape) As Integer
            If shape.HasChart = MsoTriState.msoTrue Then
                Return FindLengthOfPPTSeriesXValues(shape.Chart)
            ElseIf shape.Type = MsoShapeType.msoPicture Then
                Return GetSourceLandmark(shape).ChartAlignPositionRates.Count
            End If
            Throw New AlignShapesToChartException(NotAChartErrorMessage)
        End Function

    End Class

End Namespace
