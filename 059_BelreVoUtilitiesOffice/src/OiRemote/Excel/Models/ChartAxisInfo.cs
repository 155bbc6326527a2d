using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Describes detailed properties of a chart axis instance.
    /// </summary>
    public class ChartAxisInfo
    {
        /// <summary>
        /// Represents the type of an axis.
        /// </summary>
        [JsonProperty("axisType")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlAxisType AxisType { get; set; }

        /// <summary>
        /// Represents the group of an axis.
        /// </summary>
        [JsonProperty("axisGroup")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlAxisGroup AxisGroup { get; set; }

        /// <summary>
        /// Indicates whether the axis is enabled.
        /// </summary>
        [JsonProperty("enabled")]
        public bool? Enabled { get; set; }

        /// <summary>
        /// Indicates whether the axis has a title.
        /// </summary>
        [JsonProperty("hasTitle")]
        public bool? HasTitle { get; set; }

        /// <summary>
        /// Represents the title of the axis.
        /// </summary>
        [JsonProperty("titleText")]
        public string TitleText { get; set; }

        /// <summary>
        /// Contains several properties of this axis' title font.
        /// </summary>
        [JsonProperty("titleFont")]
        public ChartFontInfo TitleFont { get; set; }

        /// <summary>
        /// Indicates the minimum scale value of the value axis.
        /// </summary>
        [JsonProperty("minimumScale")]
        public double? MinimumScale { get; set; }

        /// <summary>
        /// Indicates the maximum scale value of the value axis.
        /// </summary>
        [JsonProperty("maximumScale")]
        public double? MaximumScale { get; set; }

        /// <summary>
        /// Indicates the major scale unit for the value axis.
        /// </summary>
        [JsonProperty("majorUnit")]
        public double? MajorUnit { get; set; }

        /// <summary>
        /// indicates the minor scale unit for the value axis
        /// </summary>
        [JsonProperty("minorUnit")]
        public double? MinorUnit { get; set; }

        /// <summary>
        /// Indicates whether major gridlines are turned on or off.
        /// </summary>
        [JsonProperty("hasMajorGridlines")]
        public bool? HasMajorGridlines { get; set; }

        /// <summary>
        /// Indicates whether minor gridlines are turned on or off.
        /// </summary>
        [JsonProperty("hasMinorGridlines")]
        public bool? HasMinorGridlines { get; set; }

        /// <summary>
        /// Indicates whether the axis is to be drawn with the axis values or categories in reverse order. This is true if the plot order value is greater than zero.
        /// </summary>
        [JsonProperty("reversePlotOrder")]
        public bool? ReversePlotOrder { get; set; }

        /// <summary>
        /// Indicates whether the axis scale is linear or logarithmic.
        /// </summary>
        [JsonProperty("scaleType")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlScaleType? ScaleType { get; set; }

        /// <summary>
        /// Indicates the display format for this axis.
        /// </summary>
        [JsonProperty("numberFormat")]
        public string NumberFormat { get; set; }

        /// <summary>
        /// Indicates the category axis type.
        /// </summary>
        [JsonProperty("categoryType")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlCategoryType? CategoryType { get; set; }

        /// <summary>
        /// Indicates the display units of the value axis.
        /// </summary>
        [JsonProperty("displayUnit")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlDisplayUnit? DisplayUnit { get; set; }

        /// <summary>
        /// Returns true if the display unit label for the value axis is visible or sets whether the display unit labels are visible for the value axis.
        /// </summary>
        [JsonProperty("hasDisplayUnitLabel")]
        public bool? HasDisplayUnitLabel { get; set; }

        /// <summary>
        /// Contains several properties of the ticklabel font.
        /// </summary>
        [JsonProperty("tickLabelFont")]
        public ChartFontInfo TickLabelFont { get; set; }

        /// <summary>
        /// Indicates the position of tick-mark labels on the specified axis.
        /// </summary>
        [JsonProperty("tickLabelPosition")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlTickLabelPosition? TickLabelPosition { get; set; }

        /// <summary>
        /// Indicates the interval between tick marks on an axis.
        /// </summary>
        [JsonProperty("tickMarkSpacing")]
        public int? TickMarkSpacing { get; set; }

        /// <summary>
        /// Indicates the interval between tick-mark labels.
        /// </summary>
        [JsonProperty("tickLabelSpacing")]
        public int? TickLabelSpacing { get; set; }

        /// <summary>
        /// Sets or returns the major tick type for axes.
        /// </summary>
        [JsonProperty("majorTickMark")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlTickMark? MajorTickMark { get; set; }

        /// <summary>
        /// Sets or returns the minor tick type for axes.
        /// </summary>
        [JsonProperty("minorTickMark")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlTickMark? MinorTickMark { get; set; }

        /// <summary>
        /// Indicates where the axis will cross the other axis.
        /// </summary>
        [JsonProperty("crosses")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlAxisCrosses? Crosses { get; set; }

        /// <summary>
        /// Indicates the value on the specified axis where the other axis crosses.
        /// </summary>
        [JsonProperty("crossesAt")]
        public double? CrossesAt { get; set; }

        /// <summary>
        /// Describes the detailed properties of the line of this axis.
        /// </summary>
        [JsonProperty("axisLine")]
        public ChartLineInfo AxisLine { get; set; }

        /// <summary>
        /// Describes the detailed properties of the major gridlines.
        /// </summary>
        [JsonProperty("majorGridLine")]
        public ChartLineInfo MajorGridLine { get; set; }

        /// <summary>
        /// Describes the detailed properties of the minor gridlines.
        /// </summary>
        [JsonProperty("minorGridLine")]
        public ChartLineInfo MinorGridLine { get; set; }

        /// <summary>
        /// Indicates whether Microsoft Excel automatically determines the minimum scale.
        /// </summary>
        [JsonProperty("minimumScaleIsAuto")]
        public bool? MinimumScaleIsAuto { get; set; }

        /// <summary>
        /// Indicates whether Microsoft Excel automatically determines the maximum scale.
        /// </summary>
        [JsonProperty("maximumScaleIsAuto")]
        public bool? MaximumScaleIsAuto { get; set; }

        /// <summary>
        /// Indicates whether Microsoft Excel automatically determines the major unit scale.
        /// </summary>
        [JsonProperty("majorUnitIsAuto")]
        public bool? MajorUnitIsAuto { get; set; }

        /// <summary>
        /// Indicates whether Microsoft Excel automatically determines the minor unit scale.
        /// </summary>
        [JsonProperty("minorUnitIsAuto")]
        public bool? MinorUnitIsAuto { get; set; }

        /// <summary>
        /// Indicates whether the base unit is automatically set by Microsoft Excel.
        /// </summary>
        [JsonProperty("baseUnit")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlTimeUnit? BaseUnit { get; set; }

        /// <summary>
        /// Returns true if the base unit is automatically set by Microsoft Excel or sets whether the base unit is automatically set by Microsoft Excel.
        /// </summary>
        [JsonProperty("baseUnitIsAuto")]
        public bool? BaseUnitIsAuto { get; set; }
    }
}
