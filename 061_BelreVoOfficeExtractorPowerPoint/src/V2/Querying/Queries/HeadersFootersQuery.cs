using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    /// <summary>
    /// A query for a Headers and Footers Object
    /// </summary>
    public class HeadersFootersQuery: IQueryNode
    {
        /// <summary>
        /// Represents whether to display headers and footers on the title slide.
        /// </summary>
        public Boolean? DisplayOnTitleSlide { get; set; }

        /// <summary>
        /// When true, indicates whether there is a slide headers are set to show on every slide by default.
        /// </summary>
        public HeaderFooterQuery Header { get; set; }

        /// <summary>
        /// When true, indicates whether there is a slide footers are set to show on every slide by default.
        /// </summary>
        public HeaderFooterQuery Footer { get; set; }

        /// <summary>
        /// When true, returns whether there are slide date and times that are set to show on every slide by default.
        /// </summary>
        public HeaderFooterQuery DateAndTime { get; set; }

        /// <summary>
        /// When true, returns whether there are slide numbers that are set to show on every slide by default.
        /// </summary>
        public HeaderFooterQuery SlideNumber { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public HeadersFootersWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Children come back in a fixed order: header, footer, dateAndTime, slideNumber, then
        /// $where. Anything that walks the tree visits them in that order. The method is an
        /// explicit interface member, so it can only be called through an IQueryNode reference. It
        /// is also a lazy iterator, so the null checks run during enumeration, not when the method
        /// is called.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            // Only sub-queries that were actually supplied are yielded. A null property means that
            // branch was not asked for, so it is skipped instead of handed to the walker as an
            // empty node.
            if (Header != null)
                yield return ("header", Header);
            if (Footer != null)
                yield return ("footer", Footer);
            if (DateAndTime != null)
                yield return ("dateAndTime", DateAndTime);
            if (SlideNumber != null)
                yield return ("slideNumber", SlideNumber);
            // The "$where" key matches the JsonProperty name on Where, so the filter node is
            // reported under the same name it had in the request JSON. Keep these two strings in
            // step if either is renamed.
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Notes Page Object
    /// </summary>
    public class NotesPageQuery: IQueryNode
    {
        /// <summary>
        /// A query for a Shapes Object
        /// </summary>
        public ShapesQuery Shapes { get; set; }

        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public NotesPageWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields the shapes sub-query and then the filter, each only when it is non-null. A
        /// notes-page request with neither set yields an empty sequence.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Shapes != null)
                yield return ("shapes", Shapes);
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Chart Object
    /// </summary>
    public class ChartQuery: IQueryNode
    {
        /// <summary>
        /// Represents the index value of the type of chart
        /// </summary>
        public Boolean? ChartType { get; set; }

        /// <summary>
        /// Returns the chart style index. Can only be set to an index between 1 and 48, inclusive.
        /// </summary>
        public Boolean? ChartStyle { get; set; }

        /// <summary>
        /// Returns whether the chart has a title. Can be a manual title or an automatically generated title.
        /// </summary>
        public Boolean? HasTitle { get; set; }

        /// <summary>
        /// Returns whether the chart has a legend.
        /// </summary>
        public Boolean? HasLegend { get; set; }

        /// <summary>
        /// Represents whether the data table is shown on the chart.
        /// </summary>
        public Boolean? HasDataTable { get; set; }

        /// <summary>
        /// Represents the elevation (in degrees) of the set of axes on a three-dimensional chart
        /// </summary>
        public Boolean? Elevation { get; set; }

        /// <summary>
        /// Represents the rotation of the x and y axes when viewed from the origin. Can be set only if the Perspective property is True.
        /// </summary>
        public Boolean? Rotation { get; set; }

        /// <summary>
        /// Represents the angle (in degrees) between the farthest and the closest parts of a chart.
        /// </summary>
        public Boolean? Perspective { get; set; }

        /// <summary>
        /// Represents the shape of 3-D column, cone, pyramid and bar charts.
        /// </summary>
        public Boolean? BarShape { get; set; }

        /// <summary>
        /// Represents the way the chart is grouped
        /// </summary>
        public Boolean? PlotBy { get; set; }

        /// <summary>
        /// Represents the way blank cells are plotted on the chart.
        /// </summary>
        public Boolean? DisplayBlanksAs { get; set; }

        /// <summary>
        /// Represents whether the data labels overflow their max value. Can only be set if the chart type is a bar chart.
        /// </summary>
        public Boolean? ShowDataLabelsOverMaximum { get; set; }

        /// <summary>
        /// Represents the number of groups which are depicted as varying nesting levels on the chart.
        /// </summary>
        public Boolean? ChartGroupCount { get; set; }

        /// <summary>
        /// A query for a Chart Title Object
        /// </summary>
        public ChartTitleQuery Title { get; set; }

        /// <summary>
        /// A query for a Chart Legend Object
        /// </summary>
        public ChartLegendQuery Legend { get; set; }

        /// <summary>
        /// A query for a Chart Plot Area Object
        /// </summary>
        public ChartPlotAreaQuery PlotArea { get; set; }

        /// <summary>
        /// A query for a Chart Area Object
        /// </summary>
        public ChartAreaQuery ChartArea { get; set; }

        /// <summary>
        /// A query for a Chart Axis Object
        /// </summary>
        public ChartAxisQuery Axes { get; set; }

        /// <summary>
        /// A query for a Shapes Object
        /// </summary>
        public ShapesQuery ParentShape { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public ChartWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The nullable Boolean flags above are leaf selections and are never yielded. Only the
        /// nested query objects and the filter count as children. For example, a chart request with
        /// hasLegend true and a title sub-query yields exactly one child, ("title", Title).
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Title != null)
                yield return ("title", Title);
            if (Legend != null)
                yield return ("legend", Legend);
            if (PlotArea != null)
                yield return ("plotArea", PlotArea);
            if (ChartArea != null)
                yield return ("chartArea", ChartArea);
            if (Axes != null)
                yield return ("axes", Axes);
            // ParentShape is yielded under "parentShape" like any other child. A walker that
            // follows it reaches a ShapesQuery, which can hold further nested queries of its own,
            // so recursion depth depends on the request rather than being fixed by this type.
            if (ParentShape != null)
                yield return ("parentShape", ParentShape);
            // The filter is always enumerated after every ordinary sub-query. A consumer that
            // relies on seeing all sub-queries before the criteria depends on this position.
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Chart Title Object
    /// </summary>
    public class ChartTitleQuery: IQueryNode
    {
        /// <summary>
        /// Returns the text string that is the title of the object.
        /// </summary>
        public Boolean? Text { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public ChartTitleWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The title request has no nested query objects, so the filter is its only possible child.
        /// With no $where given, enumeration is empty.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Chart Legend Object
    /// </summary>
    public class ChartLegendQuery: IQueryNode
    {
        /// <summary>
        /// Represents the position of the object relative to the chart.
        /// </summary>
        public Boolean? Position { get; set; }

        /// <summary>
        /// Returns whether the legend position can overlap the chart.
        /// </summary>
        public Boolean? IncludeInLayout { get; set; }

        /// <summary>
        /// A query for a Chart Legend Entry Object
        /// </summary>
        public ChartLegendEntryQuery Entries { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public ChartLegendWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Entries is a nested query and is yielded before the filter. Position and IncludeInLayout
        /// are plain flags and never appear here.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Entries != null)
                yield return ("entries", Entries);
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Chart Legend Entry Object
    /// </summary>
    public class ChartLegendEntryQuery: IQueryNode
    {
        /// <summary>
        /// Represents the index for the entry
        /// </summary>
        public Boolean? Index { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public ChartLegendEntryWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Only the filter can be a child here. The Index flag is a selection, not a node.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Chart Axis Object
    /// </summary>
    public class ChartAxisQuery: IQueryNode
    {
        /// <summary>
        /// Returns the type of axis it is for the specified chart.
        /// </summary>
        public Boolean? Type { get; set; }

        /// <summary>
        /// Represents the type of axis group.
        /// </summary>
        public Boolean? AxisGroup { get; set; }

        /// <summary>
        /// Returns or sets the type of value to use to categorize the data on a category axis.
        /// </summary>
        public Boolean? CategoryType { get; set; }

        /// <summary>
        /// Returns whether or not the axis has a title.
        /// </summary>
        public Boolean? HasTitle { get; set; }

        /// <summary>
        /// Returns or sets the title text for the axis.
        /// </summary>
        public Boolean? AxisTitle { get; set; }

        /// <summary>
        /// Represents the minimum value on the value axis.
        /// </summary>
        public Boolean? MinimumScale { get; set; }

        /// <summary>
        /// Returns or sets the maximum value on the value axis.
        /// </summary>
        public Boolean? MaximumScale { get; set; }

        /// <summary>
        /// Represents whether the scale is linear or logarithmic.
        /// </summary>
        public Boolean? ScaleType { get; set; }

        /// <summary>
        /// Represents whether the axis is reversed.
        /// </summary>
        public Boolean? ReversePlotOrder { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public ChartAxisWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Every axis selection is a Boolean flag, so the filter is the only child this node can
        /// report.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Chart Plot Area Object
    /// </summary>
    public class ChartPlotAreaQuery: IQueryNode
    {
        /// <summary>
        /// Represents the top position of the object (in points), including any space for the axis and axis labels. 
        /// </summary>
        public Boolean? Top { get; set; }

        /// <summary>
        /// Represents the left position (in points) of the object, including any space for the axis and axis labels. 
        /// </summary>
        public Boolean? Left { get; set; }

        /// <summary>
        /// Represents the width (in points) of the object, including any space for the axis and axis labels. 
        /// </summary>
        public Boolean? Width { get; set; }

        /// <summary>
        /// Represents the height (in points) of the object, including any space for the axis and axis labels. 
        /// </summary>
        public Boolean? Height { get; set; }

        /// <summary>
        /// Represents the position of the top inside edge of the plot area.
        /// </summary>
        public Boolean? InsideTop { get; set; }

        /// <summary>
        /// Represents the position of the left inside edge of the plot area.
        /// </summary>
        public Boolean? InsideLeft { get; set; }

        /// <summary>
        /// Represents the width of the plot area.
        /// </summary>
        public Boolean? InsideWidth { get; set; }

        /// <summary>
        /// Represents the height of the plot area.
        /// </summary>
        public Boolean? InsideHeight { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public ChartPlotAreaWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The plot-area flags are all leaf selections, so only the filter is yielded, and only
        /// when present.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Chart Area Object
    /// </summary>
    public class ChartAreaQuery: IQueryNode
    {
        /// <summary>
        /// Represents the top position of the object (in points), including any space for the axis and axis labels. 
        /// </summary>
        public Boolean? Top { get; set; }

        /// <summary>
        /// Represents the left position of the object (in points), including any space for the axis and axis labels. 
        /// </summary>
        public Boolean? Left { get; set; }

        /// <summary>
        /// Represents the width (in points) of the object, including any space for the axis and axis labels. 
        /// </summary>
        public Boolean? Width { get; set; }

        /// <summary>
        /// Represents the height (in points) of the object, including any space for the axis and axis labels. 
        /// </summary>
        public Boolean? Height { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public ChartAreaWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Returns at most one child, the filter, because the chart-area request has no nested
        /// query objects.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Tags Object
    /// </summary>
    public class TagsQuery: IQueryNode
    {
        /// <summary>
        /// Returns the name of the specified object. This property is read-only Variant.
        /// </summary>
        public Boolean? Name { get; set; }

        /// <summary>
        /// Returns the value of the Tag item for a particular object. This property accepts and returns a String Variant.
        /// </summary>
        public Boolean? Value { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public TagWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// A tag request holds only leaf flags, so the $where filter is its sole possible child.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Cell Borders Object
    /// </summary>
    public class CellBordersQuery: IQueryNode
    {
        /// <summary>
        /// Represents the type of border.
        /// </summary>
        public Boolean? Type { get; set; }

        /// <summary>
        /// A query for a Line Format Object
        /// </summary>
        public LineFormatQuery LineFormat { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public CellBorderWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The lineFormat child comes before the filter. The Type flag is a selection and is not
        /// enumerated.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (LineFormat != null)
                yield return ("lineFormat", LineFormat);
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Callout Object
    /// </summary>
    public class CalloutQuery: IQueryNode
    {
        /// <summary>
        /// Determines whether the callout line is preceded by a fully drawn accent bar. If True, PowerPoint draws an accent bar, an extension of the callout line. If False, PowerPoint does not draw the accent bar.
        /// </summary>
        public Boolean? Accent { get; set; }

        /// <summary>
        /// Determines whether the callout line is straight (separate and unattached to the shape) or at a 60, 45, or 30 degree angle.
        /// </summary>
        public Boolean? Angle { get; set; }

        /// <summary>
        /// Determines the attachment of the callout to the shape and the shape's border. It can be True or False.
        /// </summary>
        public Boolean? AutoAttach { get; set; }

        /// <summary>
        /// Determines whether the length of the callout is controlled automatically.
        /// </summary>
        public Boolean? AutoLength { get; set; }

        /// <summary>
        /// Determines whether the callout line is drawn as one solid color, or as two colors that produce the effect of a border.
        /// </summary>
        public Boolean? Border { get; set; }

        /// <summary>
        /// Determines the angle of the drop relative to the attachment point; it can be decimal value from -360 to 360.
        /// </summary>
        public Boolean? Drop { get; set; }

        /// <summary>
        /// Determines whether the attachment point is determined automatically, and if it's not, what it's distance is computed from.
        /// </summary>
        public Boolean? DropType { get; set; }

        /// <summary>
        /// Determines the space between the end of the callout line and the edge of the callout's text box; must be between 0 and 500, inclusive.
        /// </summary>
        public Boolean? Gap { get; set; }

        /// <summary>
        /// Determines the length of the callout line if the AutoLength property is set to False; ranges from 0 to 9999.
        /// </summary>
        public Boolean? Length { get; set; }

        /// <summary>
        /// Determines the type of callout.
        /// </summary>
        public Boolean? Type { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public CalloutWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// All callout selections are Boolean flags, so this yields only the filter, if one was
        /// supplied.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Text Effect Format Object
    /// </summary>
    public class TextEffectFormatQuery: IQueryNode
    {
        /// <summary>
        /// Returns True if the WordArt text is displayed in boldface. Read/write MsoTriState.
        /// </summary>
        public Boolean? FontBold { get; set; }

        /// <summary>
        /// Returns True if the WordArt text is displayed in italics. Read/write MsoTriState.
        /// </summary>
        public Boolean? FontItalic { get; set; }

        /// <summary>
        /// Represents the amount of space between each character.
        /// </summary>
        public Boolean? Tracking { get; set; }

        /// <summary>
        /// Represents the shifting up and down of each letter from its normal position.
        /// </summary>
        public Boolean? RotatedChars { get; set; }

        /// <summary>
        /// Represents whether each character has the same height.
        /// </summary>
        public Boolean? NormalizedHeight { get; set; }

        /// <summary>
        /// Identifies if kerning pairs are supported for the type.
        /// </summary>
        public Boolean? KernedPairs { get; set; }

        /// <summary>
        /// Returns or sets a Long that represents the font size of the shape’s text.
        /// </summary>
        public Boolean? FontSize { get; set; }

        /// <summary>
        /// Returns the WordArt text font name. Read-only String.
        /// </summary>
        public Boolean? FontName { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public TextEffectFormatWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// No nested queries exist on this node, so enumeration yields nothing or just ("$where",
        /// Where).
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Crop Object
    /// </summary>
    public class CropQuery: IQueryNode
    {
        /// <summary>
        /// Returns or sets a Single that represents the X-offset of the upper-left corner of the shape’s visible picture from the upper-left corner of the shape. May be positive (picture slides right) or negative (picture slides left). Read/write.
        /// </summary>
        public Boolean? PictureOffsetX { get; set; }

        /// <summary>
        /// Returns or sets the Y position of the upper-left corner of the shape’s visible picture from the upper-left corner of the shape. May be positive (image slides down) or negative (image slides up). Read/write.
        /// </summary>
        public Boolean? PictureOffsetY { get; set; }

        /// <summary>
        /// Returns or sets a Single that represents the width of the shape’s visible picture. Must be positive. Read/write.
        /// </summary>
        public Boolean? PictureWidth { get; set; }

        /// <summary>
        /// Returns or sets a Single that represents the height of the shape’s visible picture. Must be positive. Read/write.
        /// </summary>
        public Boolean? PictureHeight { get; set; }

        /// <summary>
        /// Returns a Single that represents the left position of the cropped shape’s image. Read-only.
        /// </summary>
        public Boolean? ShapeLeft { get; set; }

        /// <summary>
        /// Returns a Single that represents the distance between the top of the original image and the top edge of the picture frame after cropping. Read-only.
        /// </summary>
        public Boolean? ShapeTop { get; set; }

        /// <summary>
        /// Returns a Single that represents the width of the cropped shape’s image. Read-only.
        /// </summary>
        public Boolean? ShapeWidth { get; set; }

        /// <summary>
        /// Returns a Single that represents the height of the cropped shape’s image. Read-only.
        /// </summary>
        public Boolean? ShapeHeight { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public CropWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Crop requests are reached through PictureFormatQuery.Crop. Here only the filter is
        /// reported as a child.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Picture Format Object
    /// </summary>
    public class PictureFormatQuery: IQueryNode
    {
        /// <summary>
        /// Returns or sets the brightness of the shape’s picture. Read/write.
        /// </summary>
        public Boolean? Brightness { get; set; }

        /// <summary>
        /// Returns or sets the contrast of the shape’s picture. Read/write.
        /// </summary>
        public Boolean? Contrast { get; set; }

        /// <summary>
        /// Returns or sets the number of points that are cropped off the left side of the shape’s picture. Must be nonnegative. Read/write.
        /// </summary>
        public Boolean? CropLeft { get; set; }

        /// <summary>
        /// Returns or sets the number of points cropped off the top of the shape’s picture. Must be nonnegative. Read/write.
        /// </summary>
        public Boolean? CropTop { get; set; }

        /// <summary>
        /// Returns or sets the number of points cropped from the right side of the shape’s picture. Must be nonnegative. Read/write.
        /// </summary>
        public Boolean? CropRight { get; set; }

        /// <summary>
        /// Returns or sets the number of points cropped off the bottom of the shape’s picture. Must be nonnegative. Read/write.
        /// </summary>
        public Boolean? CropBottom { get; set; }

        /// <summary>
        /// Returns or sets the color type of the shape’s picture. Read/write.
        /// </summary>
        public Boolean? ColorType { get; set; }

        /// <summary>
        /// Returns or sets the color that is treated as transparent in a GIF or PNG picture. Read/write.
        /// </summary>
        public Boolean? TransparencyColor { get; set; }

        /// <summary>
        /// Indicates whether the picture has a transparent background set. Read/write Boolean.
        /// </summary>
        public Boolean? TransparentBackground { get; set; }

        /// <summary>
        /// A query for a Crop Object
        /// </summary>
        public CropQuery Crop { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public PictureFormatWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The crop sub-query is yielded under "crop" ahead of the filter. A picture-format request
        /// with only flags set yields nothing.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            // Crop is the only nested query on this type. The brightness, contrast and crop-edge
            // flags are leaves.
            if (Crop != null)
                yield return ("crop", Crop);
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Text Style Level Object
    /// </summary>
    public class TextStyleLevelsQuery: IQueryNode
    {
        /// <summary>
        /// A query for a Paragraph Format Object
        /// </summary>
        public ParagraphFormatQuery ParagraphFormat { get; set; }

        /// <summary>
        /// A query for a Font Object
        /// </summary>
        public FontQuery Font { get; set; }

        /// <summary>
        /// Represents the outline level of the text.
        /// </summary>
        public Boolean? Level { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public TextStyleLevelWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Order is paragraphFormat, font, then $where. Level is a flag and is not yielded.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (ParagraphFormat != null)
                yield return ("paragraphFormat", ParagraphFormat);
            if (Font != null)
                yield return ("font", Font);
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Text Style Object
    /// </summary>
    public class TextStyleQuery: IQueryNode
    {
        /// <summary>
        /// A query for a Text Style Level Object
        /// </summary>
        public TextStyleLevelsQuery Levels { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public TextStyleWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The levels child is yielded before the filter. A text-style request without levels or a
        /// filter has no children.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Levels != null)
                yield return ("levels", Levels);
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Text Styles Object
    /// </summary>
    public class TextStylesQuery: IQueryNode
    {
        /// <summary>
        /// A query for a Text Style Object
        /// </summary>
        public TextStyleQuery Title { get; set; }

        /// <summary>
        /// A query for a Text Style Object
        /// </summary>
        public TextStyleQuery Body { get; set; }

        /// <summary>
        /// A query for a Text Style Object
        /// </summary>
        public TextStyleQuery Default { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public TextStylesWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Title, Body and Default share the TextStyleQuery type but are yielded under distinct
        /// keys: title, body and default. The walker therefore tells them apart by key, not by
        /// type.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Title != null)
                yield return ("title", Title);
            if (Body != null)
                yield return ("body", Body);
            // The key is the lowercase string "default". Only the C# property name collides with
            // the keyword, and the key does not.
            if (Default != null)
                yield return ("default", Default);
            // As in every query type here, the filter is the last child enumerated.
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Font Scheme Object
    /// </summary>
    public class FontSchemeQuery: IQueryNode
    {
        /// <summary>
        /// Returns the Major Latin font name for this font scheme. Read-only.
        /// </summary>
        public Boolean? LatinMajorFont { get; set; }

        /// <summary>
        /// Returns the Minor Latin font name for this font scheme. Read-only.
        /// </summary>
        public Boolean? LatinMinorFont { get; set; }

        /// <summary>
        /// Returns the name of the Major East Asian font in the font scheme. Read-only.
        /// </summary>
        public Boolean? EastAsianMajorFont { get; set; }

        /// <summary>
        /// Returns the name of the Minor East Asian font in the font scheme. Read-only.
        /// </summary>
        public Boolean? EastAsianMinorFont { get; set; }

        /// <summary>
        /// Returns the name of the Major Complex Script font in the font scheme. Read-only.
        /// </summary>
        public Boolean? ComplexScriptMajorFont { get; set; }

        /// <summary>
        /// Returns the name of the Minor Complex Script font in the font scheme. Read-only.
        /// </summary>
        public Boolean? ComplexScriptMinorFont { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public FontSchemeWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The font-name selections are all Boolean flags, so only the filter can be a child.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Color Scheme Object
    /// </summary>
    public class ColorSchemeQuery: IQueryNode
    {
        /// <summary>
        /// Returns or sets an RGB value that represents the first dark color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Dark1 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the first light color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Light1 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the second dark color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Dark2 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the second light color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Light2 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the first accent color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Accent1 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the second accent color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Accent2 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the third accent color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Accent3 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the fourth accent color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Accent4 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the fifth accent color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Accent5 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the sixth accent color in a color scheme of the presentation.
        /// </summary>
        public Boolean? Accent6 { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the color used to identify hyperlinks in a color scheme of the presentation.
        /// </summary>
        public Boolean? Hyperlink { get; set; }

        /// <summary>
        /// Returns or sets an RGB value that represents the color used to identify hyperlinks that have been clicked or followed in a color scheme that you use in your presentation.
        /// </summary>
        public Boolean? FollowedHyperlink { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public ColorSchemeWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// None of the colour-slot selections are nested queries, so enumeration yields at most the
        /// $where filter.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Presentation Fonts Object
    /// </summary>
    public class PresentationFontsQuery: IQueryNode
    {
        /// <summary>
        /// Returns the name of the specified font. Read-only.
        /// </summary>
        public Boolean? Name { get; set; }

        /// <summary>
        /// Returns True if the specified font is embedded.
        /// </summary>
        public Boolean? Embedded { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public PresentationFontWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The name and embedded selections are flags, so this node reports only its filter, if
        /// any.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Where != null)
                yield return ("$where", Where);
        }
    }

    /// <summary>
    /// A query for a Document Properties Object
    /// </summary>
    public class DocumentPropertiesQuery: IQueryNode
    {
        /// <summary>
        /// Returns the name of the specified object. Read-only.
        /// </summary>
        public Boolean? Name { get; set; }

        /// <summary>
        /// Returns the object’s Microsoft Office type.
        /// </summary>
        public Boolean? Type { get; set; }

        /// <summary>
        /// Returns or sets a String specifically representing a String type whenever the object is a custom document property.
        /// </summary>
        public Boolean? StringValue { get; set; }

        /// <summary>
        /// Represents a float type whenever the object is a custom document property.
        /// </summary>
        public Boolean? FloatValue { get; set; }

        /// <summary>
        /// Represents a float or integer type whenever the object is a custom document property.
        /// </summary>
        public Boolean? NumberValue { get; set; }

        /// <summary>
        /// Represents a boolean type whenever the object is a custom document property.
        /// </summary>
        public Boolean? BooleanValue { get; set; }

        /// <summary>
        /// Represents a date type whenever the object is a custom document property.
        /// </summary>
        public Boolean? DateValue { get; set; }

        
        /// <summary>
        /// Filters for query criteria
        /// </summary>
        [JsonProperty("$where")]
        public DocumentPropertyWhere Where { get; set; }

        
        /// <summary>
        /// Capturing unknown properties
        /// </summary>
        [JsonExtensionData]
        public Dictionary<String, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The typed value flags are leaf selections and are not enumerated. The only child is the
        /// filter, when it is non-null.
        /// </summary>
        IEnumerable<(String, IQueryNode)> IQueryNode.GetChildren()
        {
            // UnknownProperties is never enumerated here. Extra JSON members captured by the
            // extension data are held on the object but are not walked as children.
            if (Where != null)
                yield return ("$where", Where);
        }
    }
}
