Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Namespace ChartTool

''' <summary>
''' How each info class reads its part of a chart and pastes it into another chart's part. The
''' parts are read late-bound, as the elements of a chart (chart area, plot area, title, legend,
''' axis, gridlines) share the members Format.Fill, Format.Line, Border and Font.
''' </summary>
Friend Module InfoCapture

    ''' <summary>
    ''' The rich-text font of an element that holds text (title, legend, axis title), or Nothing
    ''' where the element has none (tick labels).
    ''' </summary>
    Public Function Font2Of(ByVal vElement As Object) As Object
        ' Any failure along the late-bound path (Format, TextFrame2 or TextRange missing on this
        ' element) falls to the Catch. The caller then gets Nothing and pastes the plain font
        ' only.
        Try
            Return vElement.Format.TextFrame2.TextRange.Font
        Catch
            Return Nothing
        End Try
    End Function

End Module

Partial Public Class ColorFormatInfo
    ''' <summary>
    ''' Keeps only the RGB value of the colour, as an Integer; theme colours and tints are not read.
    ''' </summary>
    Public Sub New(ByVal vColor As Object)
        Me.RGB = CInt(vColor.RGB)
    End Sub

    ''' <summary>
    ''' Writing RGB back sets the target colour to that exact value.
    ''' </summary>
    Public Sub PasteInto(ByVal vColor As Object)
        vColor.RGB = Me.RGB
    End Sub
End Class

Partial Public Class GradientStopInfo
    ''' <summary>
    ''' Sets stop vIndex (1-based) of vStops, or adds it when vStops has fewer stops.
    ''' </summary>
    Public Sub PasteInto(ByVal vStops As Object, ByVal vIndex As Integer)
        ' Stops are 1-based. An index within the target's count overwrites that stop; a higher
        ' index adds a new stop. For example, copying 3 stops onto a 2-stop gradient sets stops 1
        ' and 2, then inserts the third.
        If vIndex <= vStops.Count Then
            Dim vStop = vStops(vIndex)
            vStop.Position = Me.Position
            vStop.Transparency = Me.Transparency
            Me.Color.PasteInto(vStop.Color)
        Else
            ' Insert takes the colour as a raw RGB value, so the stop's ColorFormatInfo is read
            ' directly rather than pasted.
            vStops.Insert(Me.Color.RGB, Me.Position, Me.Transparency)
        End If
    End Sub
End Class

Partial Public Class GradientStopsInfo
    ''' <summary>
    ''' Count and Stops are filled together here, so Count equals Stops.Count after construction.
    ''' PasteInto relies on this when it trims the target.
    ''' </summary>
    Public Sub New(ByVal vStops As Object)
        Me.Count = vStops.Count
        Me.Stops = New List(Of GradientStopInfo)
        For i As Integer = 1 To Me.Count
            Me.Stops.Add(New GradientStopInfo(vStops(i)))
        Next
    End Sub

    ''' <summary>
    ''' Leaves vStops with the same stops as the copied gradient: extra stops are deleted.
    ''' </summary>
    Public Sub PasteInto(ByVal vStops As Object)
        ' Stops are pasted in order, so the target's first stops are overwritten before any extra
        ' stop is inserted.
        For i As Integer = 1 To Me.Stops.Count
            Me.Stops(i - 1).PasteInto(vStops, i)
        Next
        ' Trims the target down to the copied count, from the end, but never below two stops. For
        ' example, a 5-stop target with 3 copied stops loses stops 5 and 4. With 1 copied stop, it
        ' keeps 2.
        While vStops.Count > Me.Count AndAlso vStops.Count > 2
            vStops.Delete(vStops.Count)
        End While
    End Sub
End Class

Partial Public Class FillInfo
    ''' <summary>
    ''' Both colours are read for every fill type. Pattern and the gradient settings are read only
    ''' for the type that has them, so other types leave those fields unset.
    ''' </summary>
    Public Sub New(ByVal vFill As Object)
        Me.Visible = vFill.Visible
        Me.Type = vFill.Type
        Me.ForeColor = New ColorFormatInfo(vFill.ForeColor)
        Me.BackColor = New ColorFormatInfo(vFill.BackColor)
        If Me.Type = MsoFillType.msoFillPatterned Then Me.Pattern = vFill.Pattern
        ' A gradient keeps its style, variant, angle and all its stops. Preset colours also keep
        ' the preset type, which PasteInto needs to rebuild the preset.
        If Me.Type = MsoFillType.msoFillGradient Then
            Me.GradientColorType = vFill.GradientColorType
            Me.GradientStyle = vFill.GradientStyle
            Me.GradientVariant = vFill.GradientVariant
            Me.GradientAngle = vFill.GradientAngle
            Me.GradientStops = New GradientStopsInfo(vFill.GradientStops)
            If Me.GradientColorType = MsoGradientColorType.msoGradientPresetColors Then Me.PresetGradientType = vFill.PresetGradientType
        End If
    End Sub

    ''' <summary>
    ''' A hidden fill hides the target's fill; solid, patterned and gradient fills are made again
    ''' with the copied colours. Textures and pictures keep the target's own fill.
    ''' </summary>
    Public Sub PasteInto(ByVal vFill As Object)
        ' A hidden fill copies only its visibility; the target's other fill settings are left as
        ' they were.
        If Me.Visible = MsoTriState.msoFalse Then
            vFill.Visible = MsoTriState.msoFalse
            Exit Sub
        End If
        vFill.Visible = MsoTriState.msoTrue
        ' Only solid, patterned and gradient fills have a case. Any other type is just made
        ' visible and keeps the target's own fill.
        Select Case Me.Type
            Case MsoFillType.msoFillSolid
                vFill.Solid()
                Me.ForeColor.PasteInto(vFill.ForeColor)
            Case MsoFillType.msoFillPatterned
                vFill.Patterned(Me.Pattern)
                Me.ForeColor.PasteInto(vFill.ForeColor)
                Me.BackColor.PasteInto(vFill.BackColor)
            Case MsoFillType.msoFillGradient
                ' A preset gradient is rebuilt from its preset alone. Any other gradient is made
                ' as a two-colour gradient and then given the copied stops.
                If Me.GradientColorType = MsoGradientColorType.msoGradientPresetColors Then
                    vFill.PresetGradient(Me.GradientStyle, Me.GradientVariant, Me.PresetGradientType)
                Else
                    ' The fore colour is set before TwoColorGradient builds the gradient. The
                    ' copied stops that follow then set each stop's own colour and position.
                    Me.ForeColor.PasteInto(vFill.ForeColor)
                    vFill.TwoColorGradient(Me.GradientStyle, Me.GradientVariant)
                    Me.GradientStops.PasteInto(vFill.GradientStops)
                End If
                ' The angle is written once the gradient exists, after PresetGradient or
                ' TwoColorGradient has made it.
                vFill.GradientAngle = Me.GradientAngle
        End Select
    End Sub
End Class

Partial Public Class LineInfo
    ''' <summary>
    ''' Reads the line of a chart element: its Format.Line, and its Border's line style.
    ''' </summary>
    Public Sub New(ByVal vElement As Object)
        ' Format.Line carries the colour, weight, dash and arrowheads. The Border's LineStyle is
        ' read from the element itself.
        Dim vLine = vElement.Format.Line
        Me.Visible = vLine.Visible
        Me.Weight = vLine.Weight
        Me.Style = vLine.Style
        Me.DashStyle = vLine.DashStyle
        Me.Transparency = vLine.Transparency
        Me.ForeColor = New ColorFormatInfo(vLine.ForeColor)
        Me.LineStyle = vElement.Border.LineStyle
        Me.BeginArrowheadLength = vLine.BeginArrowheadLength
        Me.BeginArrowheadWidth = vLine.BeginArrowheadWidth
        Me.BeginArrowheadStyle = vLine.BeginArrowheadStyle
        Me.EndArrowheadLength = vLine.EndArrowheadLength
        Me.EndArrowheadWidth = vLine.EndArrowheadWidth
        Me.EndArrowheadStyle = vLine.EndArrowheadStyle
    End Sub

    Public Sub PasteInto(ByVal vElement As Object)
        Dim vLine = vElement.Format.Line
        ' A hidden line copies only its visibility; the target line's other settings stay.
        If Me.Visible = MsoTriState.msoFalse Then
            vLine.Visible = MsoTriState.msoFalse
            Exit Sub
        End If
        vLine.Visible = MsoTriState.msoTrue
        ' The line is made visible before its colour and weight are written, so a target line that
        ' was hidden shows the copied look.
        Me.ForeColor.PasteInto(vLine.ForeColor)
        vLine.Weight = Me.Weight
        vLine.Style = Me.Style
        vLine.DashStyle = Me.DashStyle
        vLine.Transparency = Me.Transparency
        vLine.BeginArrowheadLength = Me.BeginArrowheadLength
        vLine.BeginArrowheadWidth = Me.BeginArrowheadWidth
        vLine.BeginArrowheadStyle = Me.BeginArrowheadStyle
        vLine.EndArrowheadLength = Me.EndArrowheadLength
        vLine.EndArrowheadWidth = Me.EndArrowheadWidth
        vLine.EndArrowheadStyle = Me.EndArrowheadStyle
    End Sub
End Class

Partial Public Class FontInfo
    ''' <summary>
    ''' Reads an element's font (vFont) and, where the element holds rich text, its text font
    ''' (vFont2, else Nothing), which carries the fill, caps, spacing and underline.
    ''' </summary>
    Public Sub New(ByVal vFont As Object, ByVal vFont2 As Object)
        ' Size, name, colour and strikethrough come from the element's font. Bold and italic are
        ' stored as MsoTriState from CBool of the font value.
        Me.Size = vFont.Size
        Me.Name = vFont.Name
        Me.Color = vFont.Color
        Me.Strikethrough = vFont.Strikethrough
        Me.Bold = If(CBool(vFont.Bold), MsoTriState.msoTrue, MsoTriState.msoFalse)
        Me.Italic = If(CBool(vFont.Italic), MsoTriState.msoTrue, MsoTriState.msoFalse)
        ' Without a text font (tick labels), Fill and the other text-font fields stay unset.
        ' PasteInto then falls back to the plain font colour.
        If vFont2 Is Nothing Then Exit Sub
        Me.Fill = New FillInfo(vFont2.Fill)
        Me.NameAscii = vFont2.NameAscii
        Me.NameComplexScript = vFont2.NameComplexScript
        Me.NameFarEast = vFont2.NameFarEast
        Me.Caps = vFont2.Caps
        Me.Equalize = vFont2.Equalize
        Me.Kerning = vFont2.Kerning
        Me.Spacing = vFont2.Spacing
        Me.Strike = vFont2.Strike
        Me.Superscript = vFont2.Superscript
        Me.Subscript = vFont2.Subscript
        Me.BaselineOffset = vFont2.BaselineOffset
        Me.UnderlineColor = New ColorFormatInfo(vFont2.UnderlineColor)
        Me.UnderlineStyle = vFont2.UnderlineStyle
    End Sub

    ''' <summary>
    ''' Pastes into an element's font; with the text font given as well, a copied text fill takes
    ''' the place of the font colour where it is valid.
    ''' </summary>
    Public Sub PasteInto(ByVal vFont As Object, Optional ByVal vFont2 As Object = Nothing)
        ' The plain font is always written first: name, size, bold, italic and strikethrough. Bold
        ' and italic go back as Booleans from the stored tri-state.
        vFont.Name = Me.Name
        vFont.Size = Me.Size
        vFont.Bold = (Me.Bold = MsoTriState.msoTrue)
        vFont.Italic = (Me.Italic = MsoTriState.msoTrue)
        vFont.Strikethrough = Me.Strikethrough
        ' With no target text font, or no copied text fill, only Color can carry the colour.
        If vFont2 Is Nothing OrElse Me.Fill Is Nothing Then
            vFont.Color = Me.Color
            Exit Sub
        End If
        ' IsFillFontColorValid decides between pasting the whole text fill into vFont2.Fill and
        ' setting the plain colour.
        If Me.IsFillFontColorValid() Then Me.Fill.PasteInto(vFont2.Fill) Else vFont.Color = Me.Color
        vFont2.NameAscii = Me.NameAscii
        vFont2.NameComplexScript = Me.NameComplexScript
        vFont2.NameFarEast = Me.NameFarEast
        ' A mixed value comes from text whose runs differ, and is not written back. For example,
        ' msoCapsMixed leaves the target's caps as they are.
        If Me.Caps <> MsoTextCaps.msoCapsMixed Then vFont2.Caps = Me.Caps
        If Me.Strike <> MsoTextStrike.msoStrikeMixed Then vFont2.Strike = Me.Strike
        vFont2.Equalize = Me.Equalize
        vFont2.Kerning = Me.Kerning
        vFont2.Spacing = Me.Spacing
        vFont2.Superscript = Me.Superscript
        vFont2.Subscript = Me.Subscript
        vFont2.BaselineOffset = Me.BaselineOffset
        vFont2.UnderlineStyle = Me.UnderlineStyle
        ' The underline colour is written only when there is an underline to show it.
        If Me.UnderlineStyle <> MsoTextUnderlineType.msoNoUnderline Then Me.UnderlineColor.PasteInto(vFont2.UnderlineColor)
    End Sub
End Class

Partial Public Class TickLabelsInfo
    ''' <summary>
    ''' Tick labels have no rich-text font, so FontInfo gets Nothing and keeps only the plain font
    ''' fields.
    ''' </summary>
    Public Sub New(ByVal vTickLabels As Object)
        Me.NumberFormat = vTickLabels.NumberFormat
        Me.NumberFormatLinked = vTickLabels.NumberFormatLinked
        Me.Font = New FontInfo(vTickLabels.Font, Nothing)
        ' Offset exists on category axes only. On a value axis the read fails and Offset keeps its
        ' default; the paste below tolerates the same failure.
        Try
            Me.Offset = vTickLabels.Offset ' category axes only
        Catch
        End Try
    End Sub

    Public Sub PasteInto(ByVal vTickLabels As Object)
        ' Linking is written before the format. An explicit format is written only when the copied
        ' labels were not linked to the source data.
        vTickLabels.NumberFormatLinked = Me.NumberFormatLinked
        If Not Me.NumberFormatLinked Then vTickLabels.NumberFormat = Me.NumberFormat
        Me.Font.PasteInto(vTickLabels.Font)
        Try
            vTickLabels.Offset = Me.Offset
        Catch
        End Try
    End Sub
End Class

Partial Public Class AxisTitleInfo
    ''' <summary>
    ''' An axis title carries the same fill, font and line as other titles, plus its orientation.
    ''' </summary>
    Public Sub New(ByVal vTitle As Object)
        Me.Fill = New FillInfo(vTitle.Format.Fill)
        Me.Font = New FontInfo(vTitle.Font, Font2Of(vTitle))
        Me.Line = New LineInfo(vTitle)
        Me.Orientation = vTitle.Orientation
    End Sub

    Public Sub PasteInto(ByVal vTitle As Object)
        Me.Fill.PasteInto(vTitle.Format.Fill)
        Me.Font.PasteInto(vTitle.Font, Font2Of(vTitle))
        Me.Line.PasteInto(vTitle)
        vTitle.Orientation = Me.Orientation
    End Sub
End Class

Partial Public Class ChartTitleInfo
    ''' <summary>
    ''' Only reads the title; ChartInfo pastes its fill, font and line separately through
    ''' PasteBorders, PasteFontsAndTextSize and PasteAreaFills.
    ''' </summary>
    Public Sub New(ByVal vTitle As Object)
        Me.Fill = New FillInfo(vTitle.Format.Fill)
        Me.Font = New FontInfo(vTitle.Font, Font2Of(vTitle))
        Me.Line = New LineInfo(vTitle)
    End Sub
End Class

Partial Public Class LegendInfo
    Public Sub New(ByVal vLegend As Object)
        Me.Fill = New FillInfo(vLegend.Format.Fill)
        Me.Font = New FontInfo(vLegend.Font, Font2Of(vLegend))
        Me.Line = New LineInfo(vLegend)
    End Sub
End Class

Partial Public Class PlotAreaInfo
    ''' <summary>
    ''' The plot area has no font, so only its fill and line are read.
    ''' </summary>
    Public Sub New(ByVal vPlotArea As Object)
        Me.Fill = New FillInfo(vPlotArea.Format.Fill)
        Me.Line = New LineInfo(vPlotArea)
    End Sub
End Class

Partial Public Class ChartAreaInfo
    ''' <summary>
    ''' Height and Width are used by ChartInfo.PasteChartSizing to size the target chart's
    ''' container.
    ''' </summary>
    Public Sub New(ByVal vChartArea As Object)
        Me.Height = vChartArea.Height
        Me.Width = vChartArea.Width
        Me.RoundedCorners = vChartArea.RoundedCorners
        Me.Fill = New FillInfo(vChartArea.Format.Fill)
        Me.Line = New LineInfo(vChartArea)
    End Sub
End Class

Partial Public Class AxisInfo
    ''' <summary>
    ''' Reads what every axis has, then what only a category axis or only a value axis has.
    ''' </summary>
    Public Sub New(ByVal vAxis As Object)
        ' Title and gridlines are read only when the axis has them, so their fields stay Nothing
        ' otherwise.
        Me.Fill = New FillInfo(vAxis.Format.Fill)
        Me.Line = New LineInfo(vAxis)
        If vAxis.HasTitle Then Me.AxisTitle = New AxisTitleInfo(vAxis.AxisTitle)
        If vAxis.HasMajorGridlines Then Me.MajorGridlines = New LineInfo(vAxis.MajorGridlines)
        If vAxis.HasMinorGridlines Then Me.MinorGridlines = New LineInfo(vAxis.MinorGridlines)
        Me.ReversePlotOrder = vAxis.ReversePlotOrder
        Me.TickLabelPosition = vAxis.TickLabelPosition
        Me.TickLabels = New TickLabelsInfo(vAxis.TickLabels)
        Me.MajorTickMark = vAxis.MajorTickMark
        Me.MinorTickMark = vAxis.MinorTickMark
        ' Category axes keep their spacing and category settings; value axes keep their scale and
        ' display unit.
        If vAxis.Type = Excel.XlAxisType.xlCategory Then
            Me.AxisBetweenCategories = vAxis.AxisBetweenCategories
            Me.CategoryType = vAxis.CategoryType
            Me.TickLabelSpacingIsAuto = vAxis.TickLabelSpacingIsAuto
            Me.TickLabelSpacing = vAxis.TickLabelSpacing
        Else
            Me.ScaleType = vAxis.ScaleType
            Me.DisplayUnit = vAxis.DisplayUnit
            Me.HasDisplayUnitLabel = vAxis.HasDisplayUnitLabel
        End If
    End Sub

    ''' <summary>
    ''' Pastes the axis' look; its title and gridlines come and go as on the copied axis.
    ''' </summary>
    Public Sub PasteInto(ByVal vAxis As Object)
        Me.Fill.PasteInto(vAxis.Format.Fill)
        Me.Line.PasteInto(vAxis)
        ' HasTitle is set on the target before the title is pasted, so the target's title exists
        ' to receive it. Gridlines follow the same order.
        vAxis.HasTitle = Me.HasTitle()
        If Me.HasTitle() Then Me.AxisTitle.PasteInto(vAxis.AxisTitle)
        vAxis.HasMajorGridlines = Me.HasMajorGridlines()
        If Me.HasMajorGridlines() Then Me.MajorGridlines.PasteInto(vAxis.MajorGridlines)
        vAxis.HasMinorGridlines = Me.HasMinorGridlines()
        If Me.HasMinorGridlines() Then Me.MinorGridlines.PasteInto(vAxis.MinorGridlines)
        vAxis.ReversePlotOrder = Me.ReversePlotOrder
        vAxis.TickLabelPosition = Me.TickLabelPosition
        Me.TickLabels.PasteInto(vAxis.TickLabels)
        vAxis.MajorTickMark = Me.MajorTickMark
        vAxis.MinorTickMark = Me.MinorTickMark
        If vAxis.Type = Excel.XlAxisType.xlCategory Then
            vAxis.AxisBetweenCategories = Me.AxisBetweenCategories
            vAxis.CategoryType = Me.CategoryType
            ' Automatic spacing is restored as automatic; otherwise the copied fixed spacing is
            ' written.
            If Me.TickLabelSpacingIsAuto Then vAxis.TickLabelSpacingIsAuto = True Else vAxis.TickLabelSpacing = Me.TickLabelSpacing
        Else
            vAxis.ScaleType = Me.ScaleType
            vAxis.DisplayUnit = Me.DisplayUnit
            vAxis.HasDisplayUnitLabel = Me.HasDisplayUnitLabel
        End If
    End Sub
End Class

Partial Public Class ChartInfo
    ''' <summary>
    ''' Copies the formatting of vChart: its area, plot area, title, legend and the four axes it may
    ''' have. The selection at that time is kept, so a paste that moves it can put it back.
    ''' </summary>
    Public Sub New(ByVal vChart As Excel.Chart)
        ' vSource gives late-bound access to the chart's parts, so the info classes can read them
        ' as plain objects.
        Dim vSource As Object = vChart
        Me.ChartType = vChart.ChartType
        Me.ChartArea = New ChartAreaInfo(vSource.ChartArea)
        Me.PlotArea = New PlotAreaInfo(vSource.PlotArea)
        If vChart.HasTitle Then Me.ChartTitle = New ChartTitleInfo(vChart.ChartTitle)
        If vChart.HasLegend Then Me.Legend = New LegendInfo(vChart.Legend)
        Me.AxisCategoryPrimary = ReadAxis(vSource, Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)
        Me.AxisCategorySecondary = ReadAxis(vSource, Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary)
        Me.AxisValuePrimary = ReadAxis(vSource, Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)
        Me.AxisValueSecondary = ReadAxis(vSource, Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary)
        ' Each copy describes a single chart; ChartResult collects the outcome flags that the
        ' paste steps set.
        Me.NumberOfCharts = 1
        Me.ChartResult = New OperationContext
        ' The host application's selection at copy time is kept in OriginalSelection.
        Me.OriginalSelection = mDOM.HostApp.Selection
    End Sub

    ''' <summary>
    ''' The axis of that type and group, or Nothing where the chart has none (pie charts have
    ''' none at all).
    ''' </summary>
    Private Shared Function ReadAxis(ByVal vChart As Object, ByVal xlType As Excel.XlAxisType, ByVal xlGroup As Excel.XlAxisGroup) As AxisInfo
        ' HasAxis can fail for chart types that have no axes; any failure here gives Nothing, the
        ' same as a missing axis.
        Try
            If Not vChart.HasAxis(xlType, xlGroup) Then Return Nothing
            Return New AxisInfo(vChart.Axes(xlType, xlGroup))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a type and group to one of the four stored axes. For example, xlValue with xlSecondary
    ''' gives AxisValueSecondary.
    ''' </summary>
    Private Function AxisFor(ByVal xlType As Excel.XlAxisType, ByVal xlGroup As Excel.XlAxisGroup) As AxisInfo
        If xlType = Excel.XlAxisType.xlCategory Then Return If(xlGroup = Excel.XlAxisGroup.xlPrimary, Me.AxisCategoryPrimary, Me.AxisCategorySecondary)
        Return If(xlGroup = Excel.XlAxisGroup.xlPrimary, Me.AxisValuePrimary, Me.AxisValueSecondary)
    End Function

    ''' <summary>
    ''' The two types crossed with the two groups give the four axis combinations that the paste
    ''' loops walk.
    ''' </summary>
    Private Shared ReadOnly AxisTypes As Excel.XlAxisType() = {Excel.XlAxisType.xlCategory, Excel.XlAxisType.xlValue}
    Private Shared ReadOnly AxisGroups As Excel.XlAxisGroup() = {Excel.XlAxisGroup.xlPrimary, Excel.XlAxisGroup.xlSecondary}

    ''' <summary>
    ''' IsPastingAll is True for the whole run of steps. Axes come before fonts, so titles the axis
    ''' paste turns on exist when the fonts are pasted.
    ''' </summary>
    Public Sub PasteAllFormatting(ByVal vChart As Excel.Chart)
        Me.ChartResult.IsPastingAll = True
        PasteChartSizing(vChart)
        PasteBorders(vChart)
        PasteAxesAndGridlines(vChart)
        PasteFontsAndTextSize(vChart)
        PasteAreaFills(vChart)
        Me.ChartResult.IsPastingAll = False
    End Sub

    ''' <summary>
    ''' An embedded chart takes the copied size; a chart sheet's size is fixed.
    ''' </summary>
    Public Sub PasteChartSizing(ByVal vChart As Excel.Chart)
        ' A chart sheet's parent is its Workbook, and the sheet keeps its size. An embedded
        ' chart's parent is its container, which takes the copied height and width.
        Dim vParent As Object = vChart.Parent
        If TypeOf vParent Is Excel.Workbook Then
            Me.ChartResult.IsChartSheet = True
            Exit Sub
        End If
        vParent.Height = Me.ChartArea.Height
        vParent.Width = Me.ChartArea.Width
    End Sub

    Public Sub PasteBorders(ByVal vChart As Excel.Chart)
        Dim vTarget As Object = vChart
        ' Chart area and plot area lines are always pasted. Title and legend lines are pasted only
        ' when both charts have that part.
        Me.ChartArea.Line.PasteInto(vTarget.ChartArea)
        vTarget.ChartArea.RoundedCorners = Me.ChartArea.RoundedCorners
        Me.PlotArea.Line.PasteInto(vTarget.PlotArea)
        If Me.HasTitle() AndAlso vChart.HasTitle Then Me.ChartTitle.Line.PasteInto(vChart.ChartTitle)
        If Me.HasLegend() AndAlso vChart.HasLegend Then Me.Legend.Line.PasteInto(vChart.Legend)
    End Sub

    ''' <summary>
    ''' Axes and gridlines go only to a chart of the copied chart's type; a copied chart without
    ''' axes has none to give.
    ''' </summary>
    Public Sub PasteAxesAndGridlines(ByVal vChart As Excel.Chart)
        ' With differing chart types, no axis is touched and the IncompatibleChartTypesCompared
        ' flag records the skip.
        If vChart.ChartType <> Me.ChartType Then
            Me.ChartResult.IncompatibleChartTypesCompared = True
            Exit Sub
        End If
        Dim vTarget As Object = vChart
        Dim vAnyAxis As Boolean = False
        For Each xlType In AxisTypes
            For Each xlGroup In AxisGroups
                If Not Me.HasAxis(xlType, xlGroup) Then Continue For
                vAnyAxis = True
                ' Each axis the copied chart has is switched on in the target before its look is
                ' pasted. Target axes the copied chart lacks are left as they are.
                vTarget.HasAxis(xlType, xlGroup) = True
                AxisFor(xlType, xlGroup).PasteInto(vTarget.Axes(xlType, xlGroup))
            Next
        Next
        ' When the copied chart had none of the four axes, the ChartDoesntContainAxisAndGridlines
        ' flag records it.
        If Not vAnyAxis Then Me.ChartResult.ChartDoesntContainAxisAndGridlines = True
    End Sub

    Public Sub PasteFontsAndTextSize(ByVal vChart As Excel.Chart)
        ' Title and legend fonts are pasted whatever the chart type; axis fonts only when the
        ' types match.
        If Me.HasTitle() AndAlso vChart.HasTitle Then Me.ChartTitle.Font.PasteInto(vChart.ChartTitle.Font, Font2Of(vChart.ChartTitle))
        If Me.HasLegend() AndAlso vChart.HasLegend Then Me.Legend.Font.PasteInto(vChart.Legend.Font, Font2Of(vChart.Legend))
        If vChart.ChartType <> Me.ChartType Then Exit Sub
        Dim vTarget As Object = vChart
        For Each xlType In AxisTypes
            For Each xlGroup In AxisGroups
                ' An axis font is pasted only where both charts have that axis. The axis title
                ' font is pasted only where both axes have a title.
                If Not Me.HasAxis(xlType, xlGroup) OrElse Not vTarget.HasAxis(xlType, xlGroup) Then Continue For
                Dim vAxis = vTarget.Axes(xlType, xlGroup)
                Dim vInfo = AxisFor(xlType, xlGroup)
                vInfo.TickLabels.Font.PasteInto(vAxis.TickLabels.Font)
                If vInfo.HasTitle() AndAlso vAxis.HasTitle Then vInfo.AxisTitle.Font.PasteInto(vAxis.AxisTitle.Font, Font2Of(vAxis.AxisTitle))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Area fills always go to the chart and plot areas. Title and legend fills go only where both
    ''' charts show that part.
    ''' </summary>
    Public Sub PasteAreaFills(ByVal vChart As Excel.Chart)
        Dim vTarget As Object = vChart
        Me.ChartArea.Fill.PasteInto(vTarget.ChartArea.Format.Fill)
        Me.PlotArea.Fill.PasteInto(vTarget.PlotArea.Format.Fill)
        If Me.HasTitle() AndAlso vChart.HasTitle Then Me.ChartTitle.Fill.PasteInto(vChart.ChartTitle.Format.Fill)
        If Me.HasLegend() AndAlso vChart.HasLegend Then Me.Legend.Fill.PasteInto(vChart.Legend.Format.Fill)
    End Sub

    ''' <summary>
    ''' Makes the chart like the copied one: its type, whether it shows a title and a legend, and
    ''' then all its formatting.
    ''' </summary>
    Public Sub ApplySourceChartFormatting(ByVal vChart As Excel.Chart)
        ' The type is set first so PasteAxesAndGridlines and PasteFontsAndTextSize find matching
        ' types and paste the axes.
        vChart.ChartType = Me.ChartType
        vChart.HasTitle = Me.HasTitle()
        ' Showing or hiding the title and legend as on the copied chart means the paste steps find
        ' exactly the parts the copy holds.
        vChart.HasLegend = Me.HasLegend()
        PasteAllFormatting(vChart)
    End Sub
End Class

End Namespace
