using Microsoft.Office.Interop.Excel;

using System;
using System.Collections.Generic;
using System.Windows.Media;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Class that wraps Excel's Chart object and its nested objects.
    ///
    /// PORTABILITY WITHIN APP:
    /// ChartInfo Models are used within BelreVo.Office.BackEnd for Office Investigator functionality
    /// They are tied directly into excel and should NOT be used in any Web Investigator.
    /// </summary>
    public partial class ChartInfo : IWorkbookObject
    {

        #region Properties that are to specify for the xpath expressions to the chart and sub objects
        /// <summary>
        /// The name of the sheet.
        /// </summary>
        public string SheetName { get; set; }

        private string chartname;
        /// <summary>
        /// The name of the chart.
        /// </summary>
        public string ChartName {
            get {
                return chartname;
            }
            set {
                chartname = value;
                // Setting a name rebuilds ChartXPath, and that setter in turn rebuilds
                // SeriesXPath, so both paths follow the name. A null name clears both.
                if (value != null) {
                    ChartXPath = string.Format("//Workbook/Worksheet/Table/Chart{0}", Util.GetXPathFilterString(value));
                }
                else {
                    ChartXPath = null;
                }
            }
        }

        private string chartxpath;
        /// <summary>
        /// The xpath to the chart object.
        /// </summary>
        public string ChartXPath {
            get {
                return chartxpath;
            }
            set {
                chartxpath = value;
                // The series path appends a Series step to the full chart path. It is
                // recomputed on every assignment, including from the ChartName setter.
                if (value != null) {
                    SeriesXPath = string.Format("{0}/Series", value);
                }
                else {
                    SeriesXPath = null;
                }
            }
        }

        private string groupingtype;
        /// <summary>
        /// The grouping type that is utilized by the Chart.
        /// </summary>
        public string GroupingType {
            get {
                return groupingtype;
            }
            set {
                // The value "Unknown" is stored as null, which lets EnsureSeries replace it with a
                // default grouping.
                groupingtype = value == "Unknown" ? null : value;
            }
        }

        private string variation;
        /// <summary>
        /// The name of the chart view variatiion.
        /// </summary>
        public string Variation {
            get {
                return variation;
            }
            set {
                // A null or "None" value is stored as "Bar", so the getter only returns null if
                // this setter has never run.
                variation = (value == "None" || value == null) ? "Bar" : value;
            }
        }

        private string innergrouptype;
        /// <summary>
        /// The inner grouping type that is utilized by the Chart.
        /// </summary>
        public string InnerGroupType {
            get {
                return innergrouptype;
            }
            set {
                // Both "Unknown" and "N/A" are stored as null when assigned through this setter.
                innergrouptype = (value == "Unknown" || value == "N/A") ? null : value;
            }
        }

        /// <summary>
        /// The xpath to the staring W/S DataPoint XML element.
        /// </summary>
        public string DataPointsXmlXPath { get; set; }
        #endregion

        #region Properties for reading required items
        private string title;
        /// <summary>
        /// The title of the chart.
        /// </summary>
        public string Title {
            get {
                // The getter always reads the live chart; a value assigned through the setter is
                // not returned here.
                return Chart.HasTitle ?
                       Chart.ChartTitle.Text :
                       null;
            }
            set {
                title = value;
            }
        }

        /// <summary>
        /// Flag to indicate presences of the chart title.
        /// </summary>
        public bool TitleVisible {
            get {
                return Chart.HasTitle;
            }
            set {
                Chart.HasTitle = value;
            }
        }

        private XlChartType? charttype;
        /// <summary>
        /// The type of the chart.
        /// </summary>
        public XlChartType? ChartType {
            get {
                // The getter always returns the live chart type; the setter only stores a value
                // that this getter does not use.
                return Chart.ChartType;
            }
            set {
                charttype = value;
            }
        }

        private XlRowCol? plotby;
        /// <summary>
        /// The orientation of the chart data points.
        /// </summary>
        public XlRowCol? PlotBy {
            get {
                return Chart.PlotBy;
            }
            set {
                plotby = value;
            }
        }

        private ChartStyle chartstyle;
        /// <summary>
        /// The chart style.
        /// </summary>
        public ChartStyle ChartStyle {
            get {
                // A stored style is used only when its Id is positive. Otherwise the style is read
                // from the chart each time.
                return (null == chartstyle || chartstyle.Id <= 0) ? ChartStyleReader.GetSpecificChartStyle(Chart) : chartstyle;
            }
            set {
                chartstyle = value;
            }
        }

        private List<ChartGroupInfo> groups;
        /// <summary>
        /// The group information for charts with groups.
        ///
        /// DEV NOTE: PlotGroups.Parent == Chart, and PlotGroups.Count == Chart.PlotGroups.Count
        /// </summary>
        public List<ChartGroupInfo> Groups {
            get {
                // A new list is built on every read, so changes to the returned list do not affect
                // later reads.
                List<ChartGroupInfo> groupsList = new List<ChartGroupInfo>();

                PlotGroups pgs = Chart.PlotGroups;
                // PlotGroups is indexed from 1, as Excel collections are, so the loop runs from 1
                // through Count inclusive.
                for (int i = 1; i <= pgs.Count; i++) {
                    PlotGroup pg = pgs.Item(i);
                    var cgi = ChartGroupInfo.Read(pg);
                    groupsList.Add(cgi);
                }
                return groupsList;
            }
        }

        /// <summary>
        /// Chart size related properties.
        /// </summary>
        public double? ChartAreaHeight => Chart.ChartArea.Height;

        /// <summary>
        /// Chart size related properties.
        /// </summary>
        public double? ChartAreaWidth => Chart.ChartArea.Width;

        /// <summary>
        /// Chart size related properties.
        /// </summary>
        public double? ChartAreaHeightInPoints {
            get {
                // This scales by 72/96, the ratio between 72 points per inch and 96
                // device-independent units per inch. For example, a height of 480 gives 480 * 72 /
                // 96 = 360.
                double points = (double)Chart.ChartArea.Height * 72 / 96;
                return points;
            }
        }

        /// <summary>
        /// Chart size related properties.
        /// </summary>
        public double? ChartAreaWidthInPoints {
            get {
                // This uses the same 72/96 scaling as the height. For example, a width of 640
                // gives 480.
                double points = (double)Chart.ChartArea.Width * 72 / 96;
                return points;
            }
        }

        private int legendposition;
        /// <summary>
        /// Position of the chart legend.
        /// </summary>
        public int LegendPosition {
            get {
                // The enumerated legend position is returned as its integer value.
                return (int)Chart.Legend.Position;
            }
            set {
                legendposition = value;
            }
        }

        private bool? hasLegend;
        /// <summary>
        /// The presence of the chart legend.
        /// </summary>.
        public bool? HasLegend {
            get {
                return Chart.HasLegend;
            }
            set {
                hasLegend = value;
            }
        }

        private bool? legendoverlay;
        /// <summary>
        /// If the legend overlays the chart.
        /// </summary>.
        public bool? LegendOverlay {
            get {
                return Chart.Legend.Overlay;
            }
            set {
                legendoverlay = value;
            }
        }

        private ChartLineInfo _ChartLineType;
        /// <summary>
        /// The style of the charting lines.
        /// A possible null value indicates the chart has no line.
        /// </summary>
        public ChartLineInfo ChartLineType {
            get {
                // An assigned line style takes precedence. Otherwise the style is read from the
                // first series, and only for line, scatter, pie, doughnut and stock types. Every
                // other type yields null.
                if (_ChartLineType != null) {
                    return _ChartLineType;
                }
                else {
                    switch (ChartType) {
                        case XlChartType.xlLine:
                        case XlChartType.xlLineMarkers:
                        case XlChartType.xlLineStacked:
                        case XlChartType.xlLineMarkersStacked:
                        case XlChartType.xlLineMarkersStacked100:
                        case XlChartType.xlLineStacked100:
                        case XlChartType.xlXYScatter:
                        case XlChartType.xlXYScatterLines:
                        case XlChartType.xlXYScatterLinesNoMarkers:
                        case XlChartType.xlXYScatterSmooth:
                        case XlChartType.xlXYScatterSmoothNoMarkers:
                        case XlChartType.xlPieOfPie:
                        case XlChartType.xlPieExploded:
                        case XlChartType.xlPie:
                        case XlChartType.xlDoughnutExploded:
                        case XlChartType.xlDoughnut:
                        case XlChartType.xlStockOHLC:
                        case XlChartType.xlStockHLC:
                        case XlChartType.xlStockVHLC:
                        case XlChartType.xlStockVOHLC:
                            // Series index 1 is the first series, so this read needs the chart to
                            // have at least one series.
                            return ChartStyleReader.ReadLine(Chart.SeriesCollection(1).Format.Line);
                        default:
                            return null;
                    }
                }
            }
            set {
                _ChartLineType = value;
            }
        }

        private ChartPlotAreaInfo _ChartPlotAreaInfo;
        /// <summary>
        /// Extra plot area setting.
        /// </summary>
        public ChartPlotAreaInfo ChartPlotAreaInfo {
            get {
                // An assigned value takes precedence. Otherwise a new object is built from the
                // live chart on every read.
                if (_ChartPlotAreaInfo != null) {
                    return _ChartPlotAreaInfo;
                }
                else {
                    ChartPlotAreaInfo plotAreaInfo = new ChartPlotAreaInfo();
                    // Without a data table, every data table field is set to false or null so that
                    // no earlier values carry over.
                    if (Chart.HasDataTable == true) {
                        DataTable table = Chart.DataTable;
                        plotAreaInfo.DataTableIsVisible = table.Visible;
                        plotAreaInfo.HasDataTable = Chart.HasDataTable;
                        plotAreaInfo.DataTableFont = ChartStyleReader.ReadFont(table.Font);
                        plotAreaInfo.HorizontalBorder = table.HasBorderHorizontal;
                        plotAreaInfo.VerticalBorder = table.HasBorderVertical;
                        plotAreaInfo.OutlineBorder = table.HasBorderOutline;
                        plotAreaInfo.ShowKeys = table.ShowLegendKey;
                    }
                    else {
                        plotAreaInfo.DataTableIsVisible = false;
                        plotAreaInfo.HasDataTable = false;
                        plotAreaInfo.DataTableFont = null;
                        plotAreaInfo.HorizontalBorder = false;
                        plotAreaInfo.VerticalBorder = false;
                        plotAreaInfo.OutlineBorder = false;
                        plotAreaInfo.ShowKeys = false;
                    }
                    plotAreaInfo.PlotAreaFill = ChartStyleReader.ReadInterior(Chart.PlotArea.Interior);
                    plotAreaInfo.PlotAreaBorder = ChartStyleReader.ReadLine(Chart.PlotArea.Border);
                    plotAreaInfo.ChartAreaFill = ChartStyleReader.ReadInterior(Chart.ChartArea.Interior);
                    // BackgroundColor goes through ConvertColor, so a black chart area is reported
                    // as white.
                    plotAreaInfo.BackgroundColor = ConvertColor(Chart.ChartArea.Interior.Color);
                    plotAreaInfo.ChartAreaBorder = ChartStyleReader.ReadLine(Chart.ChartArea.Border);
                    plotAreaInfo.TextFont = ChartStyleReader.ReadFont(Chart.ChartArea.Font);
                    // This copies the ChartRange property as it is at the moment of the read.
                    plotAreaInfo.ChartRange = this.ChartRange;
                    return plotAreaInfo;
                }
            }
            set {
                _ChartPlotAreaInfo = value;
            }
        }

        /// <summary>
        /// Plot area position is not set by xml style reader.
        /// Therefore I created a new class for these extra properties
        /// which cannot override the old one because it is being used
        /// throughout the backend.
        /// </summary>
        public ChartPlotAreaInfo ChartPlotAreaPosition {
            get {
                // This is always read from the live chart; there is no stored value to assign.
                var plotArea = Chart.PlotArea;
                ChartPlotAreaInfo plotAreaInfo = new ChartPlotAreaInfo();

                plotAreaInfo.Left = plotArea.Left;
                plotAreaInfo.Top = plotArea.Top;
                plotAreaInfo.Width = plotArea.Width;
                plotAreaInfo.Height = plotArea.Height;
                // Each inside measure is divided by the outer plot area size, giving a fraction of
                // the plot area. For example, InsideWidth 300 over Width 400 gives 0.75. A width
                // or height of zero makes the double division produce infinity or NaN rather than
                // throw.
                plotAreaInfo.LeftRatio = (double)Chart.PlotArea.InsideLeft / Chart.PlotArea.Width;
                plotAreaInfo.TopRatio = (double)Chart.PlotArea.InsideTop / Chart.PlotArea.Height;
                plotAreaInfo.WidthRatio = (double)Chart.PlotArea.InsideWidth / Chart.PlotArea.Width;
                plotAreaInfo.HeightRatio = (double)Chart.PlotArea.InsideHeight / Chart.PlotArea.Height;
                return plotAreaInfo;
            }
        }

        private ChartAxisInfo categoryaxis;
        /// <summary>
        /// The category axis object.
        /// </summary>
        public ChartAxisInfo CategoryAxis {
            get {
                return categoryaxis;
            }
            set {
                // The assigned value is ignored. Any assignment rereads the category axis from the
                // chart and stores that result, which the getter then returns.
                Axis axis = Chart.Axes(XlAxisType.xlCategory);
                var axisInfo = new ChartAxisInfo() {
                    HasDisplayUnitLabel = axis.HasDisplayUnitLabel,
                    CategoryType = axis.CategoryType,
                    TickMarkSpacing = axis.TickMarkSpacing,
                    TickLabelSpacing = axis.TickLabelSpacing,
                    BaseUnit = axis.BaseUnit,
                    BaseUnitIsAuto = axis.BaseUnitIsAuto,
                    TickLabelFont = ChartStyleReader.ReadFont(axis.TickLabels.Font),
                    AxisLine = ChartStyleReader.ReadLine(axis.Format.Line),
                    MajorGridLine = (axis.HasMajorGridlines)
                        ? ChartStyleReader.ReadLine(axis.MajorGridlines.Format.Line)
                        : null,
                    MinorGridLine = (axis.HasMinorGridlines)
                        ? ChartStyleReader.ReadLine(axis.MinorGridlines.Format.Line)
                        : null,
                };
                categoryaxis = axisInfo;
            }
        }

        /// <summary>
        /// Nullable category axis orientotion.
        /// Current design on Excel: From left to right, 0, 45, 90 degrees rotation. Range: -90 to 90.
        /// </summary>
        public int? CategoryAxisOrietation => Chart.Axes(XlAxisType.xlCategory).Orientation;

        /// <summary>
        /// Nullable category axis position.
        /// At what value does the Y-Axis cross the X-Axis.
        /// </summary>
        public double? CategoryAxisPosition => Chart.Axes(XlAxisType.xlCategory).CrossesAt;

        private ChartAxisInfo valueaxis;
        /// <summary>
        /// The value axis object.
        /// </summary>
        public ChartAxisInfo ValueAxis {
            get {
                return valueaxis;
            }
            set {
                // As with CategoryAxis, the assigned value is ignored and the value axis is reread
                // from the chart on each assignment.
                Axis axis = Chart.Axes(XlAxisType.xlValue);
                var axisInfo = new ChartAxisInfo() {
                    HasDisplayUnitLabel = axis.HasDisplayUnitLabel,
                    CategoryType = axis.CategoryType,
                    TickMarkSpacing = axis.TickMarkSpacing,
                    TickLabelSpacing = axis.TickLabelSpacing,
                    BaseUnit = axis.BaseUnit,
                    BaseUnitIsAuto = axis.BaseUnitIsAuto,
                    TickLabelFont = ChartStyleReader.ReadFont(axis.TickLabels.Font),
                    AxisLine = ChartStyleReader.ReadLine(axis.Format.Line),
                    MajorGridLine = (axis.HasMajorGridlines)
                        ? ChartStyleReader.ReadLine(axis.MajorGridlines.Format.Line)
                        : null,
                    MinorGridLine = (axis.HasMinorGridlines)
                        ? ChartStyleReader.ReadLine(axis.MinorGridlines.Format.Line)
                        : null,
                };
                valueaxis = axisInfo;
            }
        }

        /// <summary>
        /// Nullable y-axis position.
        /// At what value does the Y-Axis cross the X-Axis.
        /// </summary>
        public double? ValueAxisPosition => Chart.Axes(XlAxisType.xlValue).CrossesAt;

        /// <summary>
        /// Nullable y-axis orientotion.
        /// Current design on Excel: From top to down, 0, 45, 90 degrees rotation. Range: -90 to 90.
        /// </summary>
        public int? ValueAxisOrietation => Chart.Axes(XlAxisType.xlValue).Orientation;
        #endregion

        #region Other properties to interact with the workbook and worksheets
        /// <summary>
        /// The excel range of the chart.
        /// </summary>
        public Range ChartRange { get; set; }

        /// <summary>
        /// The excel range object that represents all the series located within the bounds of the chart.
        /// </summary>
        public Range SeriesRange { get; set; }

        /// <summary>
        /// The excel chart object for this <see cref="ChartInfo"/>.
        /// </summary>
        public Chart Chart { get; set; }
        #endregion

        #region Method for the ensure series to be used to create series model
        /// <summary>
        /// Ensures that values are valid.
        /// Updates the XPaths based on the specified properties.
        /// </summary>
        /// <param name="dataPointsToRead">Maximum number of data points to read for each series.</param>
        public void EnsureSeries(int? dataPointsToRead = null) {
            // Defaults are only filled in when no grouping type is set. Assigning "Unknown"
            // through the GroupingType setter also leaves it null, so that case gets defaults too.
            if (GroupingType == null) {
                if (ChartType != null) {
                    switch (ChartType) {
                        case XlChartType.xlLine:
                        case XlChartType.xlLineMarkers:
                        case XlChartType.xlLineStacked:
                        case XlChartType.xlLineMarkersStacked:
                        case XlChartType.xlLineMarkersStacked100:
                        case XlChartType.xlLineStacked100:
                        case XlChartType.xlArea:
                        case XlChartType.xlAreaStacked:
                        case XlChartType.xlAreaStacked100:
                        case XlChartType.xlBarClustered:
                        case XlChartType.xlBarStacked:
                        case XlChartType.xlBarStacked100:
                        case XlChartType.xlColumnClustered:
                        case XlChartType.xlColumnStacked:
                        case XlChartType.xlColumnStacked100:
                            // These assignments go to the backing fields, not through the setters,
                            // so the "Unknown" and "N/A" filtering in the setters does not apply.
                            // InnerGroupType can therefore hold "N/A" after this call.
                            groupingtype = "Grouped";
                            break;
                        case XlChartType.xlXYScatter:
                        case XlChartType.xlXYScatterLines:
                        case XlChartType.xlXYScatterLinesNoMarkers:
                        case XlChartType.xlXYScatterSmooth:
                        case XlChartType.xlXYScatterSmoothNoMarkers:
                        case XlChartType.xlDoughnutExploded:
                        case XlChartType.xlDoughnut:
                        case XlChartType.xlPieExploded:
                        case XlChartType.xlPie:
                        case XlChartType.xlPieOfPie:
                            innergrouptype = "N/A";
                            break;
                        case XlChartType.xlStockOHLC:
                        case XlChartType.xlStockHLC:
                        case XlChartType.xlStockVHLC:
                        case XlChartType.xlStockVOHLC:
                            // Stock charts clear both grouping values. Chart types that match no
                            // case keep whatever inner group type was already set.
                            groupingtype = innergrouptype = null;
                            break;
                    }
                }
            }

            // Assigning ChartXPath also sets SeriesXPath through its setter. So this block must
            // stay ahead of the SeriesXPath check, which then only acts if SeriesXPath is still
            // null.
            if (ChartXPath == null) {
                if (ChartName != null) {
                    ChartXPath = string.Format("//Workbook/Worksheet/Table/Chart{0}", Util.GetXPathFilterString(ChartName));
                }
                else {
                    ChartXPath = "//Workbook/Worksheet/Table/Chart";
                }
            }

            if (SeriesXPath == null) {
                if (ChartName != null) {
                    // Unlike the chart path above, this filter is built by plain concatenation, so
                    // the name goes into the quoted attribute unchanged.
                    SeriesXPath = "//Table/Chart[@ss:Name='" + ChartName + "']/Series";
                }
                else {
                    SeriesXPath = "//Table/Chart/Series";
                }
            }
        }

        /// <summary>
        /// This method converts the OLE-based BGR values to an RGB value for use WPF Color objects.
        /// https://msdn.microsoft.com/en-us/library/ms763552.aspx
        /// https://msdn.microsoft.com/en-us/library/microsoft.office.interop.excel.range.interior(v=office.15).aspx
        /// </summary>
        /// <param name="color"></param>
        /// <returns></returns>
        private Color ConvertColor(double color) {
            // Excel reports colours as an OLE value with red in the low byte, then green, then
            // blue. For example 0x0080FF (33023) gives red 255, then 33023 / 256 floored is 128
            // for green, then 0 for blue.
            color = Math.Floor(color);
            byte red = Convert.ToByte(color % 256);
            // Dividing and flooring after each byte shifts the next colour channel into the low
            // byte. The modulo keeps each channel in the 0 to 255 range that Convert.ToByte
            // accepts.
            color /= 256;
            color = Math.Floor(color);
            byte green = Convert.ToByte(color % 256);
            color /= 256;
            color = Math.Floor(color);
            byte blue = Convert.ToByte(color % 256);

            // A result of pure black (0) is returned as white, so a chart area whose colour reads
            // as 0 becomes a white background in WPF.
            if (red != 0 || green != 0 || blue != 0) {
                return Color.FromRgb(red, green, blue);
            }
            else {
                return Color.FromRgb(255, 255, 255);
            }
        }
        #endregion
    }
}
