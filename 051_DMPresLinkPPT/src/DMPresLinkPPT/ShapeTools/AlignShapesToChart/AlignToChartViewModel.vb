' View model behind the align-to-chart window. It holds the alignment options, picks the window
' title from the chart type, and runs the alignment inside one undo group. The controller
' positions the shapes against the chart. Then only as many shapes as the chart has categories are
' aligned among themselves, using the selected alignment.
Imports DMPresLinkPPT.ShapeTools.AlignShapes
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Linq
Imports DMPresLinkPPT.ShapeTools.AlignShapesToChart
Imports DMUtilities
Imports DMVBLibB
Imports BelreVo.Utilities.Atlas

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart

    Public Class AlignToChartViewModel
        Inherits ViewModelBase

        Private ReadOnly _alignToChartController As IShapesToChartAlignmentController
        Private ReadOnly _shapesAligner As IShapesAligner

        Friend Const AlignToHorizontalBarChartTitle As String = "Align To Horizontal Bar Chart"
        Friend Const AlignToVerticalBarChartTitle As String = "Align To Vertical Bar Chart"

        Public Sub New(alignToChartController As IShapesToChartAlignmentController,
                       shapesAligner As IShapesAligner,
                       alignOptions As AlignShapesOptionsViewModel)

            _alignToChartController = alignToChartController
            _shapesAligner = shapesAligner
            _AlignOptions = alignOptions

        End Sub

        Private _AlignOptions As AlignShapesOptionsViewModel
        Public ReadOnly Property AlignOptions As AlignShapesOptionsViewModel
            Get
                Return _AlignOptions
            End Get
        End Property

        ''' <summary>
        ''' Column charts get the vertical-bar title and bar charts the horizontal-bar title. Any
        ''' other chart type throws, so the options must already hold a supported type, as the
        ''' launcher's GetChartType guarantees.
        ''' </summary>
        Public ReadOnly Property WindowTitle As String
            Get
                Dim title As String
                Select Case AlignOptions.ChartType
                    Case AlignShapesToChartSupportedChartTypes.Column
                        title = AlignToVerticalBarChartTitle
                    Case AlignShapesToChartSupportedChartTypes.Bar
                        title = AlignToHorizontalBarChartTitle
                    Case Else
                        Throw New InvalidOperationException("No bar chart type value was found")
                End Select
                Return title
            End Get
        End Property

        ''' <summary>
        ''' The alignment runs between BeginUndo and EndUndo so it can be undone as one step named
        ''' "Align Shapes".
        ''' </summary>
        Public Sub Apply()
            mDOM.oDMPPTLib.iPres.BeginUndo()
            Try
                ApplyWithoutUndo()
            Catch ex As Exception
                ' Failures are logged and reported in a message box instead of being rethrown, so
                ' the caller sees Apply return normally.
                EvtaTra.Utilities.Logger.LogError("Failed to apply align shapes.", ex)
                iScreen.DMMsgBox("", "Unable to align shapes.")
            End Try
            ' EndUndo sits after the Try block, so the undo group is closed whether or not
            ' alignment failed.
            mDOM.oDMPPTLib.iPres.EndUndo("Align Shapes")
        End Sub

        Friend Sub ApplyWithoutUndo()

            ' The reordered list is written back into the options, so the controller and the Take
            ' below both see the same left-to-right order.
            AlignOptions.ShapesToAlign =
                ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes(AlignOptions.ShapesToAlign)
            _alignToChartController.AlignShapes(AlignOptions)

            ' Only outline the shapes to the same length of the chart
            ' Find the amount of series base points in the chart and what the left most PPT shape will be
            ' Match the left most chart series point with the left most PPT shape
            Dim chartSeriesLength = ShapesToChartAlignmentController.GetChartLength(AlignOptions.ChartShape)
            ' Example: a chart with 4 categories and 6 selected shapes keeps the first 4 shapes in
            ' reading order. With 3 shapes, all 3 are kept.
            Dim leftMostPPTShapes As PowerPoint.Shape() =
                    AlignOptions.ShapesToAlign.Take(chartSeriesLength).ToArray

            ' The first kept shape is the anchor, and the remaining shapes are aligned to it. If
            ' Take yields no shapes, First throws, and Apply's handler reports the error.
            _shapesAligner.AlignBy(leftMostPPTShapes.First, leftMostPPTShapes.Skip(1), AlignOptions.SelectedAlignment)
        End Sub

    End Class

End Namespace
