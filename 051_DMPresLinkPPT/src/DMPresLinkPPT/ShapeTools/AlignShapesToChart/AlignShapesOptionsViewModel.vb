' Holds the settings for aligning a row of shapes to a chart: the chart shape, the shapes in
' order, the chart type, the spacing and the alignment. The constructor checks its input and picks
' a default alignment from the chart type. The setters reject negative spacing and alignments that
' cross the chart's direction, and they raise PropertyChanged for bound views. Spacing is kept in
' centimetres or inches according to the region, and ConvertedSpacing turns it into points for the
' aligners.
Imports System.Globalization
Imports Microsoft.Office.Interop
Imports BelreVo.Utilities.Atlas
Imports DMPresLinkPPT.ShapeTools.AlignShapes
Imports DMPresLinkPPT.ShapeTools.StackShapes
Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class AlignShapesOptionsViewModel
        Inherits ViewModelBase

        Private _spacing As Single
        Private _selectedAlignment As ShapesAlignment
        ''' <summary>
        ''' Fixed at construction from the region passed in, or from the current region when none is
        ''' given.
        ''' </summary>
        Private ReadOnly _useMetricUnits As Boolean

        Public Sub New(chartShape As PowerPoint.Shape, shapesToAlign As IEnumerable(Of PowerPoint.Shape), chartType As AlignShapesToChartSupportedChartTypes, Optional spacing As Single = 0,
                       Optional regionInfo As RegionInfo = Nothing)

            ' An empty shape list is rejected as well, so aligners can count on at least one
            ' shape.
            If chartShape Is Nothing Then Throw New ArgumentNullException(NameOf(chartShape))
            If shapesToAlign Is Nothing Then Throw New ArgumentNullException(NameOf(shapesToAlign))
            If Not shapesToAlign.Any() Then Throw New ArgumentException(NameOf(shapesToAlign))

            Me.ChartShape = chartShape
            Me.ShapesToAlign = shapesToAlign
            _ChartType = chartType
            ' Set through the property, so a negative value is rejected here too.
            Me.Spacing = spacing
            If Not [Enum].IsDefined(GetType(AlignShapesToChartSupportedChartTypes), chartType) Then
                Throw New InvalidOperationException("No chart type value was found")
            End If
            ' Determine alignment based on chart type
            If chartType = AlignShapesToChartSupportedChartTypes.Bar Then
                _IsAlignmentHorizontal = True
                _selectedAlignment = DMPresLinkPPT.ShapeTools.AlignShapes.ShapesAlignment.CenterHorizontally
            Else
                _IsAlignmentHorizontal = False
                _selectedAlignment = DMPresLinkPPT.ShapeTools.AlignShapes.ShapesAlignment.CenterVertically
            End If

            _useMetricUnits = If(regionInfo IsNot Nothing, regionInfo.IsMetric, System.Globalization.RegionInfo.CurrentRegion.IsMetric)
        End Sub

        Public Property ChartShape As PowerPoint.Shape

        Public Property ShapesToAlign As IEnumerable(Of PowerPoint.Shape)

        Public ReadOnly Property ChartType As AlignShapesToChartSupportedChartTypes

        Public ReadOnly Property IsAlignmentHorizontal As Boolean

        Public ReadOnly Property ConvertedSpacing As Single
            Get
                ' Example: with metric units, a Spacing of 0.5 means 0.5 cm and is passed to
                ' DMCentimetersToPoints.
                Return CSng(UnitsToPoints(_spacing))
            End Get
        End Property

        Public Property Spacing As Single
            Get
                Return _spacing
            End Get
            Set
                If (Value < 0) Then Throw New ArgumentOutOfRangeException("Value", "Spacing should not have negative value.")
                _spacing = Value
                OnPropertyChanged("Spacing")
            End Set
        End Property

        Public Property SelectedAlignment As ShapesAlignment
            Get
                Return _selectedAlignment
            End Get
            Set
                If Not [Enum].IsDefined(GetType(ShapesAlignment), Value) Then
                    Throw New InvalidOperationException("No shapes alignment value was found")
                End If

                ' Only Column and Bar are restricted; any other chart type accepts every defined
                ' alignment.
                Dim verticalChart As Boolean = ChartType = AlignShapesToChartSupportedChartTypes.Column
                Dim horizontalChart As Boolean = ChartType = AlignShapesToChartSupportedChartTypes.Bar
                Dim verticalAlignment As Boolean = Value.IsVertical()
                If verticalAlignment AndAlso verticalChart Then
                    Throw New InvalidOperationException("For vertical (Column) charts, the alignment of shapes must be horizontal (by Top, Bottom or CenterHorizontally).")
                End If
                If Not verticalAlignment AndAlso horizontalChart Then
                    Throw New InvalidOperationException("For horizontal (Bar) charts, the alignment of shapes must be vertical (by Left, Right or CenterVertically).")
                End If

                _selectedAlignment = Value
                OnPropertyChanged("SelectedAlignment")
            End Set
        End Property

        Public ReadOnly Property SpacingUnit As String
            Get
                ' Matches the unit that UnitsToPoints assumes for Spacing.
                Return If(_useMetricUnits, "cm", "in")
            End Get
        End Property

        Private Function UnitsToPoints(units As Double) As Double
            Return If(Not _useMetricUnits, mPPTLib.DMInchesToPoints2(units, 0), mPPTLib.DMCentimetersToPoints(units))
        End Function
    End Class
End Namespace
