/*
 * Turns a parsed ChartWhere query into a tree of prebuilt predicate nodes and tests cached charts
 * against it. From converts the query once: it wraps string predicates, compiles nested
 * parent-shape, title, legend, plot-area, chart-area and axis queries with their own compiled
 * types, and recurses into "$or", "$and" and "$not". Matches then checks a chart cache field by
 * field and returns false at the first failing condition; absent predicates impose none.
 * MatchesIndex and MatchesParentShapeIndex test a position number against the "$or"/"$and"
 * structure alone, and the axis check uses the compiled axis node's MatchesIndex to filter axis
 * positions.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// A monomorphic, runtime-compiled form of <see cref="ChartWhere"/>.
    /// Built once per query, then walked against each chart cache.
    /// </summary>
    public sealed class CompiledChartWhere
    {
        /// <summary>
        /// Compiled parent-shape query; when set, a chart whose cache has no parent shape fails.
        /// </summary>
        private readonly CompiledShapeWhere _parentShape;
        /// <summary>
        /// The enum-valued fields (_chartType, _barShape, _plotBy, _displayBlanksAs) hold
        /// CompiledStringPredicate wrappers, while int and bool predicates are stored as parsed.
        /// </summary>
        private readonly CompiledStringPredicate _chartType;
        private readonly IntPredicate _chartStyle;
        private readonly BoolPredicate _hasTitle;
        private readonly BoolPredicate _hasLegend;
        private readonly BoolPredicate _hasDataTable;
        private readonly IntPredicate _elevation;
        private readonly IntPredicate _rotation;
        private readonly IntPredicate _perspective;
        private readonly CompiledStringPredicate _barShape;
        private readonly CompiledStringPredicate _plotBy;
        private readonly CompiledStringPredicate _displayBlanksAs;
        private readonly BoolPredicate _showDataLabelsOverMaximum;
        private readonly IntPredicate _chartGroupCount;

        /// <summary>
        /// Compiled sub-queries for nested chart parts; each one, when set, requires that part to
        /// be present on the cache.
        /// </summary>
        private readonly CompiledChartTitleWhere _title;
        private readonly CompiledChartLegendWhere _legend;
        private readonly CompiledChartPlotAreaWhere _plotArea;
        private readonly CompiledChartAreaWhere _chartArea;
        /// <summary>
        /// Matched against the cache's axis list as an existence test: at least one qualifying axis
        /// must pass.
        /// </summary>
        private readonly CompiledChartAxisWhere _axes;

        /// <summary>
        /// Combinator children. A null entry here comes from a null entry in the parsed query and
        /// is skipped during matching.
        /// </summary>
        private readonly CompiledChartWhere[] _or;
        private readonly CompiledChartWhere[] _and;
        private readonly CompiledChartWhere _not;

        private CompiledChartWhere(
            CompiledShapeWhere parentShape,
            CompiledStringPredicate chartType,
            IntPredicate chartStyle,
            BoolPredicate hasTitle,
            BoolPredicate hasLegend,
            BoolPredicate hasDataTable,
            IntPredicate elevation,
            IntPredicate rotation,
            IntPredicate perspective,
            CompiledStringPredicate barShape,
            CompiledStringPredicate plotBy,
            CompiledStringPredicate displayBlanksAs,
            BoolPredicate showDataLabelsOverMaximum,
            IntPredicate chartGroupCount,
            CompiledChartTitleWhere title,
            CompiledChartLegendWhere legend,
            CompiledChartPlotAreaWhere plotArea,
            CompiledChartAreaWhere chartArea,
            CompiledChartAxisWhere axes,
            CompiledChartWhere[] or,
            CompiledChartWhere[] and,
            CompiledChartWhere not)
        {
            _parentShape = parentShape;
            _chartType = chartType;
            _chartStyle = chartStyle;
            _hasTitle = hasTitle;
            _hasLegend = hasLegend;
            _hasDataTable = hasDataTable;
            _elevation = elevation;
            _rotation = rotation;
            _perspective = perspective;
            _barShape = barShape;
            _plotBy = plotBy;
            _displayBlanksAs = displayBlanksAs;
            _showDataLabelsOverMaximum = showDataLabelsOverMaximum;
            _chartGroupCount = chartGroupCount;
            _title = title;
            _legend = legend;
            _plotArea = plotArea;
            _chartArea = chartArea;
            _axes = axes;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>Compiles a parsed <see cref="ChartWhere"/> into its monomorphic counterpart.</summary>
        public static CompiledChartWhere From(ChartWhere where)
        {
            // A null query compiles to null, which every field here reads as no condition; the
            // recursive calls below rely on this for absent nested parts and null array entries.
            if (where == null)
            {
                return null;
            }

            var parentShape = CompiledShapeWhere.From(where.ParentShape);
            // Only string predicates are wrapped; int and bool predicates are passed through as
            // parsed.
            var chartType = where.ChartType != null ? new CompiledStringPredicate(where.ChartType) : null;
            var chartStyle = where.ChartStyle;
            var hasTitle = where.HasTitle;
            var hasLegend = where.HasLegend;
            var hasDataTable = where.HasDataTable;
            var elevation = where.Elevation;
            var rotation = where.Rotation;
            var perspective = where.Perspective;
            var barShape = where.BarShape != null ? new CompiledStringPredicate(where.BarShape) : null;
            var plotBy = where.PlotBy != null ? new CompiledStringPredicate(where.PlotBy) : null;
            var displayBlanksAs = where.DisplayBlanksAs != null ? new CompiledStringPredicate(where.DisplayBlanksAs) : null;
            var showDataLabelsOverMaximum = where.ShowDataLabelsOverMaximum;
            var chartGroupCount = where.ChartGroupCount;

            var title = CompiledChartTitleWhere.From(where.Title);
            var legend = CompiledChartLegendWhere.From(where.Legend);
            var plotArea = CompiledChartPlotAreaWhere.From(where.PlotArea);
            var chartArea = CompiledChartAreaWhere.From(where.ChartArea);
            var axes = CompiledChartAxisWhere.From(where.Axes);

            // Array.ConvertAll keeps length and order, so a null entry in the parsed "$or" list
            // becomes a null compiled child at the same position.
            var or = where.Or == null
                ? null
                : Array.ConvertAll(where.Or, w => From(w));

            var and = where.And == null
                ? null
                : Array.ConvertAll(where.And, w => From(w));

            // Recursion depth follows the nesting of the parsed query; a null Not yields null.
            var not = From(where.Not);

            return new CompiledChartWhere(
                parentShape,
                chartType,
                chartStyle,
                hasTitle,
                hasLegend,
                hasDataTable,
                elevation,
                rotation,
                perspective,
                barShape,
                plotBy,
                displayBlanksAs,
                showDataLabelsOverMaximum,
                chartGroupCount,
                title,
                legend,
                plotArea,
                chartArea,
                axes,
                or,
                and,
                not);
        }

        /// <summary>Returns true if the AND/OR children of this node accept <paramref name="index"/>.</summary>
        public bool MatchesIndex(int index)
        {
            // Only the combinator structure is consulted, not _not or the field predicates, so a
            // node without "$or"/"$and" returns true for any index. An "$or" array that is empty
            // or all null accepts nothing, so the node returns false.
            if (_or != null)
            {
                bool matched = false;
                foreach (var child in _or)
                {
                    if (child != null && child.MatchesIndex(index))
                    {
                        matched = true;
                        break;
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            // Null "$and" entries are skipped, so an empty or all-null "$and" accepts the index.
            if (_and != null)
            {
                foreach (var child in _and)
                {
                    if (child != null && !child.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>Returns true if this node (or any ancestor in the AND/OR tree) has a parent-shape predicate matching <paramref name="index"/>.</summary>
        public bool MatchesParentShapeIndex(int index)
        {
            // Unlike MatchesIndex, this first asks the parent-shape predicate whether it accepts
            // the index, then descends into "$or" and "$and". A node without a parent-shape
            // predicate and without combinators returns true, and _not is never consulted.
            if (_parentShape != null && !_parentShape.MatchesIndex(index))
            {
                return false;
            }

            if (_or != null)
            {
                bool matched = false;
                foreach (var child in _or)
                {
                    if (child != null && child.MatchesParentShapeIndex(index))
                    {
                        matched = true;
                        break;
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            if (_and != null)
            {
                foreach (var child in _and)
                {
                    if (child != null && !child.MatchesParentShapeIndex(index))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Checks run in a fixed order: parent shape, scalar fields, nested parts, axes, then
        /// "$or", "$and" and "$not". The first failure returns false, and a node with every field
        /// null returns true without reading the cache.
        /// </summary>
        public bool Matches(ICachedChart cache)
        {
            if (_parentShape != null)
            {
                // A parent-shape predicate cannot be met by a chart with no parent shape, so the
                // absent case fails rather than passing.
                var pCache = cache.ParentShape;
                if (pCache == null)
                {
                    return false;
                }

                if (!_parentShape.Matches(pCache))
                {
                    return false;
                }
            }

            if (_chartType != null)
            {
                // Nullable enum values are compared as text. An absent value becomes a null string
                // handed to the predicate; otherwise the enum's ToString text, normally its member
                // name, is tested.
                var typeValue = cache.ChartType;
                var v = typeValue == null ? null : typeValue.Value.ToString();
                if (!_chartType.Matches(v))
                {
                    return false;
                }
            }

            // Int and bool fields are handed to their predicates without conversion.
            if (_chartStyle != null && !_chartStyle.Matches(cache.ChartStyle))
            {
                return false;
            }

            if (_hasTitle != null && !_hasTitle.Matches(cache.HasTitle))
            {
                return false;
            }

            if (_hasLegend != null && !_hasLegend.Matches(cache.HasLegend))
            {
                return false;
            }

            if (_hasDataTable != null && !_hasDataTable.Matches(cache.HasDataTable))
            {
                return false;
            }

            if (_elevation != null && !_elevation.Matches(cache.Elevation))
            {
                return false;
            }

            if (_rotation != null && !_rotation.Matches(cache.Rotation))
            {
                return false;
            }

            if (_perspective != null && !_perspective.Matches(cache.Perspective))
            {
                return false;
            }

            // Same conversion as ChartType: null when absent, otherwise the value's ToString text.
            if (_barShape != null)
            {
                var barValue = cache.BarShape;
                var b = barValue == null ? null : barValue.Value.ToString();
                if (!_barShape.Matches(b))
                {
                    return false;
                }
            }

            if (_plotBy != null)
            {
                var plotValue = cache.PlotBy;
                var p = plotValue == null ? null : plotValue.Value.ToString();
                if (!_plotBy.Matches(p))
                {
                    return false;
                }
            }

            if (_displayBlanksAs != null)
            {
                var dValue = cache.DisplayBlanksAs;
                var d = dValue == null ? null : dValue.Value.ToString();
                if (!_displayBlanksAs.Matches(d))
                {
                    return false;
                }
            }

            if (_showDataLabelsOverMaximum != null && !_showDataLabelsOverMaximum.Matches(cache.ShowDataLabelsOverMaximum))
            {
                return false;
            }

            if (_chartGroupCount != null && !_chartGroupCount.Matches(cache.ChartGroupCount))
            {
                return false;
            }

            // Nested parts all follow one rule: a predicate on a part the cache lacks fails,
            // otherwise the compiled sub-query decides.
            if (_title != null)
            {
                var title = cache.Title;
                if (title == null)
                {
                    return false;
                }

                if (!_title.Matches(title))
                {
                    return false;
                }
            }

            if (_legend != null)
            {
                var legend = cache.Legend;
                if (legend == null)
                {
                    return false;
                }

                if (!_legend.Matches(legend))
                {
                    return false;
                }
            }

            if (_plotArea != null)
            {
                var plotArea = cache.PlotArea;
                if (plotArea == null)
                {
                    return false;
                }

                if (!_plotArea.Matches(plotArea))
                {
                    return false;
                }
            }

            if (_chartArea != null)
            {
                var chartArea = cache.ChartArea;
                if (chartArea == null)
                {
                    return false;
                }

                if (!_chartArea.Matches(chartArea))
                {
                    return false;
                }
            }

            // The index counts every position in the list, null axes included, because the
            // increment runs whether or not the axis is null. An axis qualifies only if it is
            // non-null, its position is accepted by _axes.MatchesIndex and its values pass
            // _axes.Matches. Example: with axes [null, X, Y], where X fails and Y passes, the loop
            // succeeds at index 2.
            if (_axes != null)
            {
                var axes = cache.Axes;
                if (axes == null)
                {
                    return false;
                }

                bool matched = false;
                int index = 0;
                foreach (var axis in axes)
                {
                    if (axis != null && _axes.MatchesIndex(index) && _axes.Matches(axis))
                    {
                        matched = true;
                        break;
                    }

                    index++;
                }

                // An empty axis list, or one where no axis qualifies, fails the chart.
                if (!matched)
                {
                    return false;
                }
            }

            // At least one non-null "$or" child must match; an empty or all-null "$or" array fails
            // the chart.
            if (_or != null)
            {
                bool matched = false;
                foreach (var child in _or)
                {
                    if (child != null && child.Matches(cache))
                    {
                        matched = true;
                        break;
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            // Every non-null "$and" child must match; null children are ignored.
            if (_and != null)
            {
                foreach (var child in _and)
                {
                    if (child != null && !child.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // The chart fails when the "$not" sub-query matches it; a null "$not" imposes nothing.
            if (_not != null && _not.Matches(cache))
            {
                return false;
            }

            return true;
        }
    }
}
