#region Imports

using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using CoreSchema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

#endregion

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Definition for <see cref="CoreSchema.NotesPage"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.NotesPage), typeof(NotesPageQuery))]
    public static class NotesPageDefinition
    {
        /// <summary>
        /// <see cref="Shape"/>s that are contained within this notes page
        /// </summary>
        /// <param name="s">The notes page being acted upon</param>
        /// <returns>Enumerable collection of <see cref="Shape"/>s contained in this notes page</returns>
        /// <remarks>
        /// Power Point note pages have a two <see cref="Shape"/> collections: Shapes and HeadersAndFooters.
        /// Only the Shapes collection is enumerated here.
        /// </remarks>
        [InteropCollection(typeof(ShapeDefinition))]
        public static IEnumerable<Shape> Shapes(Slide s)
        {
            // If the shapes collection cannot be read, the notes page yields no shapes instead of
            // an error.
            if (!SafeAccessor.TryGet(() => s.Shapes, out var shapes))
            {
                yield break;
            }

            // Shapes are yielded in collection order, lazily. Each one is produced only as the
            // caller advances the enumeration.
            foreach (Shape shape in shapes)
            {
                // Null members are dropped, so callers never receive a null shape.
                if (shape != null)
                {
                    yield return shape;
                }
            }
        }
    }

    /// <summary>
    /// Definition for <see cref="Chart"/>
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.Chart), typeof(ChartQuery))]
    public static class ChartDefinition
    {
        #region Context Properties

        /// <summary>
        /// Gets the shape in which the chart was embedded.
        /// </summary>
        [InteropContext(ReferenceType = typeof(ShapeDefinition))]
        public static object ParentShape { get; }

        #endregion

        /// <summary>
        /// Chart Type
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The Chart Type</returns>
        public static ChartType? ChartType(Chart c)
        {
            // A failed read of the chart type returns null instead of an error, so one unreadable
            // property does not stop extraction of the rest of the chart.
            if (!SafeAccessor.TryGet(() => c.ChartType, out Microsoft.Office.Core.XlChartType type))
            {
                return null;
            }

            // The interop chart type is mapped onto the schema's ChartType by ChartEnumConverter.
            return ChartEnumConverter.ConvertChartType(type);
        }

        /// <summary>
        /// The chart style
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The chart style</returns>
        public static int? ChartStyle(Chart c)
        {
            // The chart style is cast to int for the schema.
            return (int)c.ChartStyle;
        }

        /// <summary>
        /// A value indicating whether a <see cref="Chart"/> has a title. True or False.
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>A value indicating whether a <see cref="Chart"/> has a title</returns>
        public static bool? HasTitle(Chart c)
        {
            return c.HasTitle;
        }

        /// <summary>
        /// Gets a value that indicates whether a legend is shown on the chart
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>A value that indicates whether a legend is shown on the chart</returns>
        public static bool? HasLegend(Chart c)
        {
            return c.HasLegend;
        }

        /// <summary>
        /// Gets a value that indicates whether the chart has a data table
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>A value that indicates whether the chart has a data table</returns>
        public static bool? HasDataTable(Chart c)
        {
            return c.HasDataTable;
        }

        /// <summary>
        /// Gets the chart elevation, in degrees. (This property applies only to 3-D charts.)
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The chart elevation, in degrees</returns>
        public static int? Elevation(Chart c)
        {
            return c.Elevation;
        }

        /// <summary>
        /// Gets the chart rotation around the z-axis, in degrees. (This property applies only to 3-D charts.)
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The chart rotation around the z-axis, in degrees</returns>
        public static int? Rotation(Chart c)
        {
            // The rotation is cast to int for the schema, so any fractional part is dropped, for
            // example 20.5 becomes 20.
            return (int)c.Rotation;
        }

        /// <summary>
        /// Gets a value that indicates how much perspective is displayed in the chart.
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>A value that indicates how much perspective is displayed in the chart</returns>
        public static int? Perspective(Chart c)
        {
            return c.Perspective;
        }

        /// <summary>
        /// Gets the bar shape of the chart.
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The bar shape of the chart</returns>
        public static ChartBarShape? BarShape(Chart c)
        {
            // A failed bar shape read returns null instead of an error.
            if (!SafeAccessor.TryGet(() => c.BarShape, out XlBarShape shape))
            {
                return null;
            }

            // The interop bar shape is mapped onto the schema's ChartBarShape.
            return ChartEnumConverter.ConvertBarShape(shape);
        }

        /// <summary>
        /// Gets a value that represents whether the data for the chart's series is in rows or columns.
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>A value that represents whether the data for the chart's series is in rows or columns</returns>
        public static RowCol? PlotBy(Chart c)
        {
            // A failed PlotBy read returns null instead of an error.
            if (!SafeAccessor.TryGet(() => c.PlotBy, out XlRowCol rowCol))
            {
                return null;
            }

            // Rows or columns are mapped onto the schema's RowCol.
            return ChartEnumConverter.ConvertPlotBy(rowCol);
        }

        /// <summary>
        /// Gets the way in which blank cells are plotted on a chart.
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The way in which blank cells are plotted on a chart</returns>
        public static DisplayBlanksAs? DisplayBlanksAs(Chart c)
        {
            // A failed read of the blank-cell setting returns null instead of an error.
            if (!SafeAccessor.TryGet(() => c.DisplayBlanksAs, out XlDisplayBlanksAs blanks))
            {
                return null;
            }

            // The interop blank-cell setting is mapped onto the schema's DisplayBlanksAs.
            return ChartEnumConverter.ConvertDisplayBlanksAs(blanks);
        }

        /// <summary>
        /// Gets whether to show data if the point value exceeds the maximum scale value.
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>Whether to show data if the point value exceeds the maximum scale value</returns>
        public static bool? ShowDataLabelsOverMaximum(Chart c)
        {
            return c.ShowDataLabelsOverMaximum;
        }

        /// <summary>
        /// The number of chart groups in this chart
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The number of chart groups in this chart</returns>
        public static int? ChartGroupCount(Chart c)
        {
            // ChartGroups() returns an untyped object, so it is cast to the ChartGroups collection
            // before Count is read.
            return ((ChartGroups)c.ChartGroups()).Count;
        }

        /// <summary>
        /// The chart's title
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The chart's title</returns>
        [InteropNavigation(typeof(ChartTitleDefinition))]
        public static ChartTitle Title(Chart c)
        {
            // ChartTitle is read only after HasTitle reads true. A failed HasTitle read counts as
            // no title, so navigation yields null instead of a title object.
            if (!SafeAccessor.TryGet(() => c.HasTitle, out bool hasTitle) || !hasTitle)
            {
                return null;
            }

            // Reached only when HasTitle was read as true.
            return c.ChartTitle;
        }

        /// <summary>
        /// The chart's legend
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The chart's legend</returns>
        [InteropNavigation(typeof(ChartLegendDefinition))]
        public static Legend Legend(Chart c)
        {
            // Legend is read only after HasLegend reads true. A failed read counts as no legend
            // and yields null.
            if (!SafeAccessor.TryGet(() => c.HasLegend, out bool hasLegend) || !hasLegend)
            {
                return null;
            }

            // Reached only when HasLegend was read as true.
            return c.Legend;
        }

        /// <summary>
        /// The chart's plot area
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The chart's plot area</returns>
        [InteropNavigation(typeof(ChartPlotAreaDefinition))]
        public static PlotArea PlotArea(Chart c)
        {
            return c.PlotArea;
        }

        /// <summary>
        /// The chart's chart area
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The chart's chart area</returns>
        [InteropNavigation(typeof(ChartAreaDefinition))]
        public static ChartArea ChartArea(Chart c)
        {
            return c.ChartArea;
        }

        /// <summary>
        /// The chart's axes
        /// </summary>
        /// <param name="c">The chart being acted upon</param>
        /// <returns>The chart's axes</returns>
        [InteropCollection(typeof(ChartAxisDefinition))]
        public static IEnumerable<Axis> Axes(Chart c)
        {
            // Every combination in AxisCombinations is requested in table order. A combination the
            // chart lacks makes the read fail and is skipped, so between zero and five axes are
            // yielded, always in the order the table lists them.
            foreach (var (type, group) in AxisCombinations)
            {
                // Axes(type, group) returns an untyped object that is cast to Axis inside the
                // guarded read. A failed cast is treated like a missing axis.
                if (SafeAccessor.TryGet(() => (Axis) c.Axes(type, group), out var axis))
                {
                    yield return axis;
                }
            }
        }

        /// <summary>
        /// The axis combinations that are supported by the OOXML standard
        /// </summary>
        private static readonly (XlAxisType type, XlAxisGroup group)[] AxisCombinations = new[]
        {
            // Category
            (XlAxisType.xlCategory, XlAxisGroup.xlPrimary),
            // Value
            (XlAxisType.xlValue, XlAxisGroup.xlPrimary),
            // Series
            (XlAxisType.xlSeriesAxis, XlAxisGroup.xlPrimary),
            // Category
            (XlAxisType.xlCategory, XlAxisGroup.xlSecondary),
            // Value
            (XlAxisType.xlValue, XlAxisGroup.xlSecondary),
        };
    }

    /// <summary>
    /// Definition for <see cref="ChartTitle"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.ChartTitle), typeof(ChartTitleQuery))]
    public static class ChartTitleDefinition
    {
        /// <summary>
        /// The chart title's text
        /// </summary>
        /// <param name="t">The chart title being acted upon</param>
        /// <returns>The chart title's text</returns>
        public static string Text(ChartTitle t)
        {
            return t.Text;
        }
    }

    /// <summary>
    /// Definition for <see cref="CoreSchema.ChartLegend"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.ChartLegend), typeof(ChartLegendQuery))]
    public static class ChartLegendDefinition
    {
        /// <summary>
        /// Gets the position of the legend on the chart.
        /// </summary>
        /// <param name="l">The legend being acted upon</param>
        /// <returns>The legend's position</returns>
        public static ChartLegendPosition? Position(Legend l)
        {
            // A failed legend position read returns null instead of an error.
            if (!SafeAccessor.TryGet(() => l.Position, out XlLegendPosition position))
            {
                return null;
            }

            // The interop legend position is mapped onto the schema's ChartLegendPosition.
            return ChartEnumConverter.ConvertLegendPosition(position);
        }

        /// <summary>
        /// Gets a value indicating whether the legend should be included even when the chart is manually laid out.
        /// </summary>
        /// <param name="l">The legend being acted upon</param>
        /// <returns>A value indicating whether the legend should be included even when the chart is manually laid out</returns>
        public static bool? IncludeInLayout(Legend l)
        {
            return l.IncludeInLayout;
        }

        /// <summary>
        /// Individual entries in the legend
        /// </summary>
        /// <param name="l">The legend being acted upon</param>
        /// <returns>Individual entries in the legend</returns>
        [InteropCollection(typeof(ChartLegendEntryDefinition))]
        public static IEnumerable<LegendEntry> Entries(Legend l)
        {
            // LegendEntries() returns an untyped object that is cast here. If the call or the cast
            // fails, the legend yields no entries instead of an error.
            if (!SafeAccessor.TryGet(() => (LegendEntries) l.LegendEntries(), out var entries))
            {
                yield break;
            }

            // Without a readable count the entries cannot be addressed, so enumeration ends empty.
            if (!SafeAccessor.TryGet(() => entries.Count, out var count))
            {
                yield break;
            }

            // Item is addressed from 1 to Count inclusive. A Count of 3 reads items 1, 2 and 3,
            // and a Count of 0 yields nothing.
            for (var i = 1; i <= count; i++)
            {
                // A for-loop variable is one variable shared by every iteration. Copying it into
                // idx gives the lambda the value of this iteration, not whatever i holds when the
                // lambda runs.
                var idx = i;

                // An entry whose read fails is skipped and the rest are still enumerated, so
                // yielded entries may not be contiguous in position.
                if (SafeAccessor.TryGet(() => entries.Item(idx), out var entry))
                {
                    yield return entry;
                }
            }
        }
    }

    /// <summary>
    /// Definition for <see cref="CoreSchema.ChartLegendEntry"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.ChartLegendEntry), typeof(ChartLegendEntryQuery))]
    public static class ChartLegendEntryDefinition
    {
        /// <summary>
        /// Gets the index value for an entry.
        /// <para />
        /// <see cref="LegendEntry.Index" /> returns a 1 based value while the OOXML is 0 based. 
        /// </summary>
        /// <param name="le">The legend entry being acted upon</param>
        /// <returns>The index</returns>
        public static int? Index(LegendEntry le)
        {
            // LegendEntry.Index is 1-based and the schema index is 0-based, so the first entry
            // (Index 1) maps to 0 and the third (Index 3) to 2. A failed read gives null instead
            // of a shifted value.
            return !SafeAccessor.TryGet(() => le.Index, out var value) ? null as int? : value - 1;
        }
    }

    /// <summary>
    /// Definition for <see cref="CoreSchema.ChartAxis"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.ChartAxis), typeof(ChartAxisQuery))]
    public static class ChartAxisDefinition
    {
        /// <summary>
        /// Gets the type of this chart axis
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>The type of this chart axis</returns>
        public static ChartAxisType? Type(Axis a)
        {
            // A failed axis type read returns null instead of an error.
            if (!SafeAccessor.TryGet(() => a.Type, out XlAxisType type))
            {
                return null;
            }

            // The interop axis type is mapped onto the schema's ChartAxisType.
            return ChartEnumConverter.ConvertAxisType(type);
        }

        /// <summary>
        /// Gets the group for this chart axis (Primary or Secondary)
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>The group for this chart axis (Primary or Secondary)</returns>
        public static ChartAxisGroup? AxisGroup(Axis a)
        {
            // A failed axis group read returns null instead of an error.
            if (!SafeAccessor.TryGet(() => a.AxisGroup, out XlAxisGroup group))
            {
                return null;
            }

            // Primary or secondary is mapped onto the schema's ChartAxisGroup.
            return ChartEnumConverter.ConvertAxisGroup(group);
        }

        /// <summary>
        /// Gets the category type for this chart axis
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>The category type for this chart axis</returns>
        public static ChartCategoryType? CategoryType(Axis a)
        {
            // A failed category type read returns null instead of an error.
            if (!SafeAccessor.TryGet(() => a.CategoryType, out XlCategoryType type))
            {
                return null;
            }

            // The interop category type is mapped onto the schema's ChartCategoryType.
            return ChartEnumConverter.ConvertCategoryType(type);
        }

        /// <summary>
        /// Gets a value indicating whether the axis has a title 
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>True if the axis has a title</returns>
        public static bool? HasTitle(Axis a)
        {
            return a.HasTitle;
        }

        /// <summary>
        /// Gets the title on the axis, if it exists
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>The title on the axis</returns>
        public static string AxisTitle(Axis a)
        {
            // The title text is read only for an axis that reports a title. A failed HasTitle read
            // returns null, the same as no title.
            if (!SafeAccessor.TryGet(() => a.HasTitle, out var hasTitle) || !hasTitle)
            {
                return null;
            }

            // A title object that cannot be read also yields null, so the only value ever returned
            // apart from null is the title text.
            if (!SafeAccessor.TryGet(() => a.AxisTitle, out AxisTitle title))
            {
                return null;
            }

            return title.Text;
        }

        /// <summary>
        /// Gets the minimum value on the value axis
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>The minimum value on the value axis</returns>
        public static double? MinimumScale(Axis a)
        {
            return a.MinimumScale;
        }

        /// <summary>
        /// Gets the maximum value on the value axis
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>The maximum value on the value axis</returns>
        public static double? MaximumScale(Axis a)
        {
            return a.MaximumScale;
        }

        /// <summary>
        /// Gets the scale type of the axis
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>The scale type of the axis</returns>
        public static ChartScaleType? ScaleType(Axis a)
        {
            // A failed scale type read returns null instead of an error.
            if (!SafeAccessor.TryGet(() => a.ScaleType, out XlScaleType type))
            {
                return null;
            }

            // The interop scale type is mapped onto the schema's ChartScaleType.
            return ChartEnumConverter.ConvertScaleType(type);
        }

        /// <summary>
        /// Gets a value indicating whether to plot the axis in reverse order
        /// </summary>
        /// <param name="a">The axis being acted upon</param>
        /// <returns>A value indicating whether to plot the axis in reverse order</returns>
        public static bool? ReversePlotOrder(Axis a)
        {
            return a.ReversePlotOrder;
        }
    }

    /// <summary>
    /// Definition for <see cref="CoreSchema.ChartPlotArea"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.ChartPlotArea), typeof(ChartPlotAreaQuery))]
    public static class ChartPlotAreaDefinition
    {
        /// <summary>
        /// Gets the distance, in points, from the top edge of the plot area to the top edge of the chart area. 
        /// </summary>
        /// <param name="p">The plot area being acted upon</param>
        /// <returns>Gets the distance, in points, from the top edge of the plot area to the top edge of the chart area.</returns>
        public static double? Top(PlotArea p)
        {
            return p.Top;
        }

        /// <summary>
        /// Gets the distance, in points, from the left edge of the plot area to the left edge of the chart area. 
        /// </summary>
        /// <param name="p">The plot area being acted upon</param>
        /// <returns>Gets the distance, in points, from the left edge of the plot area to the left edge of the chart area.</returns>
        public static double? Left(PlotArea p)
        {
            return p.Left;
        }

        /// <summary>
        /// Gets the width, in points, of the plot area.
        /// </summary>
        /// <param name="p">The plot area being acted upon</param>
        /// <returns>The width, in points, of the plot area.</returns>
        public static double? Width(PlotArea p)
        {
            return p.Width;
        }

        /// <summary>
        /// Gets the height, in points, of the plot area.
        /// </summary>
        /// <param name="p">The plot area being acted upon</param>
        /// <returns>The height, in points, of the plot area.</returns>
        public static double? Height(PlotArea p)
        {
            return p.Height;
        }

        /// <summary>
        /// Gets the distance, in points, from the top edge of the plot area interior to the top edge of the plot area.
        /// </summary>
        /// <param name="p">The plot area being acted upon</param>
        /// <returns>Gets the distance, in points, from the top edge of the plot area interior to the top edge of the plot area.</returns>
        public static double? InsideTop(PlotArea p)
        {
            return p.InsideTop;
        }

        /// <summary>
        /// Gets the distance, in points, from the left edge of the plot area interior to the left edge of the plot area.
        /// </summary>
        /// <param name="p">The plot area being acted upon</param>
        /// <returns>Gets the distance, in points, from the left edge of the plot area interior to the left edge of the plot area.</returns>
        public static double? InsideLeft(PlotArea p)
        {
            return p.InsideLeft;
        }

        /// <summary>
        /// Gets the width, in points, of the plot area interior.
        /// </summary>
        /// <param name="p">The plot area being acted upon</param>
        /// <returns>Gets the width, in points, of the plot area interior.</returns>
        public static double? InsideWidth(PlotArea p)
        {
            return p.InsideWidth;
        }

        /// <summary>
        /// Gets the height, in points, of the plot area interior.
        /// </summary>
        /// <param name="p">The plot area being acted upon</param>
        /// <returns>Gets the height, in points, of the plot area interior.</returns>
        public static double? InsideHeight(PlotArea p)
        {
            return p.InsideHeight;
        }
    }

    /// <summary>
    /// Definition for <see cref="ChartArea"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.ChartArea), typeof(ChartAreaQuery))]
    public static class ChartAreaDefinition
    {
        /// <summary>
        /// Gets the distance, in points, from the top edge of the object to the top of the chart area.
        /// </summary>
        /// <param name="ca">The chart area being acted upon</param>
        /// <returns>The distance, in points, from the top edge of the object to the top of the chart area</returns>
        public static double? Top(ChartArea ca)
        {
            return ca.Top;
        }

        /// <summary>
        /// Gets the distance, in points, from the left edge of the object to the left edge of the chart area.
        /// </summary>
        /// <param name="ca">The chart area being acted upon</param>
        /// <returns>Gets the distance, in points, from the left edge of the object to the left edge of the chart area.</returns>
        public static double? Left(ChartArea ca)
        {
            return ca.Left;
        }

        /// <summary>
        /// Gets the width, in points, of the chart area.
        /// </summary>
        /// <param name="ca">The chart area being acted upon</param>
        /// <returns>Gets the width, in points, of the chart area.</returns>
        public static double? Width(ChartArea ca)
        {
            return ca.Width;
        }

        /// <summary>
        /// Gets the height, in points, of the chart area.
        /// </summary>
        /// <param name="ca">The chart area being acted upon</param>
        /// <returns>Gets the height, in points, of the chart area.</returns>
        public static double? Height(ChartArea ca)
        {
            return ca.Height;
        }
    }

    /// <summary>
    /// Definition for helper class <see cref="TagEntry"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.Tag), typeof(TagsQuery))]
    public static class TagDefinition
    {
        /// <summary>
        /// The tag's name
        /// </summary>
        /// <param name="t">The tag being acted upon.</param>
        /// <returns>The tag's name.</returns>
        public static string Name(TagEntry t)
        {
            // The name is taken from the TagEntry as it stands, with no lookup through the interop
            // layer.
            return t.Name;
        }

        /// <summary>
        /// The tag's value
        /// </summary>
        /// <param name="t">The tag being acted upon.</param>
        /// <returns>The tag's value.</returns>
        public static string Value(TagEntry t)
        {
            // The value is taken from the TagEntry as it stands, with no lookup through the
            // interop layer.
            return t.Value;
        }
    }

    /// <summary>
    /// Definition for helper class <see cref="CellBorderEntry"/>s
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(CoreSchema.CellBorder), typeof(CellBordersQuery))]
    public static class CellBorderDefinition
    {
        /// <summary>
        /// The border position
        /// </summary>
        /// <param name="e">The entry being acted upon.</param>
        /// <returns>The border position.</returns>
        public static CellBorderType? Type(CellBorderEntry e)
        {
            // The border position is already held on the entry, so it is passed through without
            // any mapping.
            return e.Type;
        }

        /// <summary>
        /// The border's line format
        /// </summary>
        /// <param name="e">The entry being acted upon.</param>
        /// <returns>The border's line format.</returns>
        [InteropNavigation(typeof(LineFormatDefinition))]
        public static LineFormat LineFormat(CellBorderEntry e)
        {
            // Navigation continues into LineFormatDefinition for this border's line.
            return e.LineFormat;
        }
    }
}
