/*
 * Translates chart-related enums read through Office interop into the extractor's schema enums:
 * chart type, axis type and group, category type, scale type, legend position, bar shape, plot
 * orientation and blank-cell display. Each method is a stateless switch on a single incoming
 * value. None of them reads or writes shared state, so they can be called in any order and any
 * number of times. Every switch ends in a default branch that returns the target enum's Unknown
 * member, so a value with no matching label still produces a result rather than an exception.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    /// <summary>Contains methods to convert Chart enums from Microsoft Office Interop to the corresponding Extractor enum</summary>
    internal static class ChartEnumConverter
    {
        /// <summary>Converts the chart type from an Office Interop enum to a chart type from the Extractor</summary>
        /// <param name="value"><see cref="Microsoft.Office.Core.XlChartType"/></param>
        /// <returns><see cref="ChartType"/></returns>
        internal static ChartType ConvertChartType(Microsoft.Office.Core.XlChartType value)
        {
            // The switch matches on the enum's underlying integer, so named members and the
            // numeric casts below are compared the same way. C# rejects two case labels with the
            // same constant, so before adding a mapping, check that its value is not already
            // listed under another name or number. Example: passing xlPie hits the Pie label and
            // returns ChartType.Pie at once; label order never changes the outcome, because a
            // value can match only one label.
            switch (value)
            {
                case Microsoft.Office.Core.XlChartType.xlArea:
                    return ChartType.Area;
                // Numeric labels like this one are cast to XlChartType so they can sit in the same
                // switch. The case fires when the incoming value's integer equals the literal,
                // whether or not the interop enum gives that integer a name. Each numeric label
                // returns its own schema member, separate from the named label next to it: 135
                // gives AreaEx while xlArea gives Area, so the two are never merged.
                case (Microsoft.Office.Core.XlChartType)135:
                    return ChartType.AreaEx;
                case Microsoft.Office.Core.XlChartType.xlAreaStacked:
                    return ChartType.AreaStacked;
                case Microsoft.Office.Core.XlChartType.xlAreaStacked100:
                    return ChartType.AreaStacked100;
                case (Microsoft.Office.Core.XlChartType)136:
                    return ChartType.AreaStackedEx;
                case (Microsoft.Office.Core.XlChartType)137:
                    return ChartType.AreaStacked100Ex;
                case Microsoft.Office.Core.XlChartType.xlBarClustered:
                    return ChartType.BarClustered;
                case (Microsoft.Office.Core.XlChartType)132:
                    return ChartType.BarClusteredEx;
                case Microsoft.Office.Core.XlChartType.xlBarOfPie:
                    return ChartType.BarOfPie;
                case Microsoft.Office.Core.XlChartType.xlBarStacked:
                    return ChartType.BarStacked;
                case Microsoft.Office.Core.XlChartType.xlBarStacked100:
                    return ChartType.BarStacked100;
                case (Microsoft.Office.Core.XlChartType)133:
                    return ChartType.BarStackedEx;
                case (Microsoft.Office.Core.XlChartType)134:
                    return ChartType.BarStacked100Ex;
                // Labels are ordered roughly alphabetically by schema result, not by interop
                // value, so the numeric labels are scattered through the switch. To find out
                // whether an integer is already handled, search the whole switch rather than one
                // numeric block.
                case (Microsoft.Office.Core.XlChartType)121:
                    return ChartType.Boxwhisker;
                case Microsoft.Office.Core.XlChartType.xlBubble:
                    return ChartType.Bubble;
                case Microsoft.Office.Core.XlChartType.xlBubble3DEffect:
                    return ChartType.Bubble3DEffect;
                case (Microsoft.Office.Core.XlChartType)139:
                    return ChartType.BubbleEx;
                case Microsoft.Office.Core.XlChartType.xlColumnClustered:
                    return ChartType.ColumnClustered;
                case (Microsoft.Office.Core.XlChartType)124:
                    return ChartType.ColumnClusteredEx;
                case Microsoft.Office.Core.XlChartType.xlColumnStacked:
                    return ChartType.ColumnStacked;
                case Microsoft.Office.Core.XlChartType.xlColumnStacked100:
                    return ChartType.ColumnStacked100;
                case (Microsoft.Office.Core.XlChartType)125:
                    return ChartType.ColumnStackedEx;
                case (Microsoft.Office.Core.XlChartType)126:
                    return ChartType.ColumnStacked100Ex;
                // The parentheses around the negative literal are required. Without them, C#
                // parses (Microsoft.Office.Core.XlChartType)-4152 as a subtraction from a type
                // name rather than as a cast, and the line does not compile. The same form is used
                // for every negative label further down.
                case (Microsoft.Office.Core.XlChartType)(-4152):
                    return ChartType.Combo;
                // These three numeric labels each return a separate Combo member. They are
                // distinct from the plain Combo result above and from OtherCombinations further
                // down, and each is chosen only by an exact integer match.
                case (Microsoft.Office.Core.XlChartType)115:
                    return ChartType.ComboAreaStackedColumnClustered;
                case (Microsoft.Office.Core.XlChartType)113:
                    return ChartType.ComboColumnClusteredLine;
                case (Microsoft.Office.Core.XlChartType)114:
                    return ChartType.ComboColumnClusteredLineSecondaryAxis;
                case Microsoft.Office.Core.XlChartType.xlConeBarClustered:
                    return ChartType.ConeBarClustered;
                case Microsoft.Office.Core.XlChartType.xlConeBarStacked:
                    return ChartType.ConeBarStacked;
                case Microsoft.Office.Core.XlChartType.xlConeBarStacked100:
                    return ChartType.ConeBarStacked100;
                case Microsoft.Office.Core.XlChartType.xlConeCol:
                    return ChartType.ConeCol;
                case Microsoft.Office.Core.XlChartType.xlConeColClustered:
                    return ChartType.ConeColClustered;
                case Microsoft.Office.Core.XlChartType.xlConeColStacked:
                    return ChartType.ConeColStacked;
                case Microsoft.Office.Core.XlChartType.xlConeColStacked100:
                    return ChartType.ConeColStacked100;
                case Microsoft.Office.Core.XlChartType.xlCylinderBarClustered:
                    return ChartType.CylinderBarClustered;
                case Microsoft.Office.Core.XlChartType.xlCylinderBarStacked:
                    return ChartType.CylinderBarStacked;
                case Microsoft.Office.Core.XlChartType.xlCylinderBarStacked100:
                    return ChartType.CylinderBarStacked100;
                case Microsoft.Office.Core.XlChartType.xlCylinderCol:
                    return ChartType.CylinderCol;
                case Microsoft.Office.Core.XlChartType.xlCylinderColClustered:
                    return ChartType.CylinderColClustered;
                case Microsoft.Office.Core.XlChartType.xlCylinderColStacked:
                    return ChartType.CylinderColStacked;
                case Microsoft.Office.Core.XlChartType.xlCylinderColStacked100:
                    return ChartType.CylinderColStacked100;
                case Microsoft.Office.Core.XlChartType.xlDoughnut:
                    return ChartType.Doughnut;
                case (Microsoft.Office.Core.XlChartType)131:
                    return ChartType.DoughnutEx;
                case Microsoft.Office.Core.XlChartType.xlDoughnutExploded:
                    return ChartType.DoughnutExploded;
                case (Microsoft.Office.Core.XlChartType)123:
                    return ChartType.Funnel;
                case (Microsoft.Office.Core.XlChartType)118:
                    return ChartType.Histogram;
                case Microsoft.Office.Core.XlChartType.xlLine:
                    return ChartType.Line;
                case (Microsoft.Office.Core.XlChartType)127:
                    return ChartType.LineEx;
                case Microsoft.Office.Core.XlChartType.xlLineMarkers:
                    return ChartType.LineMarkers;
                case Microsoft.Office.Core.XlChartType.xlLineMarkersStacked:
                    return ChartType.LineMarkersStacked;
                case Microsoft.Office.Core.XlChartType.xlLineMarkersStacked100:
                    return ChartType.LineMarkersStacked100;
                case Microsoft.Office.Core.XlChartType.xlLineStacked:
                    return ChartType.LineStacked;
                case Microsoft.Office.Core.XlChartType.xlLineStacked100:
                    return ChartType.LineStacked100;
                case (Microsoft.Office.Core.XlChartType)128:
                    return ChartType.LineStackedEx;
                case (Microsoft.Office.Core.XlChartType)129:
                    return ChartType.LineStacked100Ex;
                case (Microsoft.Office.Core.XlChartType)116:
                    return ChartType.OtherCombinations;
                case (Microsoft.Office.Core.XlChartType)122:
                    return ChartType.Pareto;
                case Microsoft.Office.Core.XlChartType.xlPie:
                    return ChartType.Pie;
                case (Microsoft.Office.Core.XlChartType)130:
                    return ChartType.PieEx;
                case Microsoft.Office.Core.XlChartType.xlPieExploded:
                    return ChartType.PieExploded;
                case Microsoft.Office.Core.XlChartType.xlPieOfPie:
                    return ChartType.PieOfPie;
                case Microsoft.Office.Core.XlChartType.xlPyramidBarClustered:
                    return ChartType.PyramidBarClustered;
                case Microsoft.Office.Core.XlChartType.xlPyramidBarStacked:
                    return ChartType.PyramidBarStacked;
                case Microsoft.Office.Core.XlChartType.xlPyramidBarStacked100:
                    return ChartType.PyramidBarStacked100;
                case Microsoft.Office.Core.XlChartType.xlPyramidCol:
                    return ChartType.PyramidCol;
                case Microsoft.Office.Core.XlChartType.xlPyramidColClustered:
                    return ChartType.PyramidColClustered;
                case Microsoft.Office.Core.XlChartType.xlPyramidColStacked:
                    return ChartType.PyramidColStacked;
                case Microsoft.Office.Core.XlChartType.xlPyramidColStacked100:
                    return ChartType.PyramidColStacked100;
                case Microsoft.Office.Core.XlChartType.xlRadar:
                    return ChartType.Radar;
                case Microsoft.Office.Core.XlChartType.xlRadarFilled:
                    return ChartType.RadarFilled;
                case Microsoft.Office.Core.XlChartType.xlRadarMarkers:
                    return ChartType.RadarMarkers;
                case (Microsoft.Office.Core.XlChartType)140:
                    return ChartType.RegionMap;
                case Microsoft.Office.Core.XlChartType.xlStockHLC:
                    return ChartType.StockHLC;
                case Microsoft.Office.Core.XlChartType.xlStockOHLC:
                    return ChartType.StockOHLC;
                case Microsoft.Office.Core.XlChartType.xlStockVHLC:
                    return ChartType.StockVHLC;
                case Microsoft.Office.Core.XlChartType.xlStockVOHLC:
                    return ChartType.StockVOHLC;
                // -2 returns SuggestedChart. It is separate from Automatic, which is reached only
                // through its own value further down, so the two never share a result.
                case (Microsoft.Office.Core.XlChartType)(-2):
                    return ChartType.SuggestedChart;
                case (Microsoft.Office.Core.XlChartType)120:
                    return ChartType.Sunburst;
                case Microsoft.Office.Core.XlChartType.xlSurface:
                    return ChartType.Surface;
                case Microsoft.Office.Core.XlChartType.xlSurfaceTopView:
                    return ChartType.SurfaceTopView;
                case Microsoft.Office.Core.XlChartType.xlSurfaceTopViewWireframe:
                    return ChartType.SurfaceTopViewWireframe;
                case Microsoft.Office.Core.XlChartType.xlSurfaceWireframe:
                    return ChartType.SurfaceWireframe;
                case (Microsoft.Office.Core.XlChartType)117:
                    return ChartType.Treemap;
                case (Microsoft.Office.Core.XlChartType)119:
                    return ChartType.Waterfall;
                case Microsoft.Office.Core.XlChartType.xlXYScatter:
                    return ChartType.XYScatter;
                case (Microsoft.Office.Core.XlChartType)138:
                    return ChartType.XYScatterEx;
                case Microsoft.Office.Core.XlChartType.xlXYScatterLines:
                    return ChartType.XYScatterLines;
                case Microsoft.Office.Core.XlChartType.xlXYScatterLinesNoMarkers:
                    return ChartType.XYScatterLinesNoMarkers;
                case Microsoft.Office.Core.XlChartType.xlXYScatterSmooth:
                    return ChartType.XYScatterSmooth;
                case Microsoft.Office.Core.XlChartType.xlXYScatterSmoothNoMarkers:
                    return ChartType.XYScatterSmoothNoMarkers;
                // The interop xl3D members are returned as ThreeD members, because a C# identifier
                // cannot begin with a digit. Otherwise the mapping is one-to-one: each 3D interop
                // member yields exactly one ThreeD result.
                case Microsoft.Office.Core.XlChartType.xl3DArea:
                    return ChartType.ThreeDArea;
                case Microsoft.Office.Core.XlChartType.xl3DAreaStacked:
                    return ChartType.ThreeDAreaStacked;
                case Microsoft.Office.Core.XlChartType.xl3DAreaStacked100:
                    return ChartType.ThreeDAreaStacked100;
                case Microsoft.Office.Core.XlChartType.xl3DBarClustered:
                    return ChartType.ThreeDBarClustered;
                case Microsoft.Office.Core.XlChartType.xl3DBarStacked:
                    return ChartType.ThreeDBarStacked;
                case Microsoft.Office.Core.XlChartType.xl3DBarStacked100:
                    return ChartType.ThreeDBarStacked100;
                case Microsoft.Office.Core.XlChartType.xl3DColumn:
                    return ChartType.ThreeDColumn;
                case Microsoft.Office.Core.XlChartType.xl3DColumnClustered:
                    return ChartType.ThreeDColumnClustered;
                case Microsoft.Office.Core.XlChartType.xl3DColumnStacked:
                    return ChartType.ThreeDColumnStacked;
                case Microsoft.Office.Core.XlChartType.xl3DColumnStacked100:
                    return ChartType.ThreeDColumnStacked100;
                case Microsoft.Office.Core.XlChartType.xl3DLine:
                    return ChartType.ThreeDLine;
                case Microsoft.Office.Core.XlChartType.xl3DPie:
                    return ChartType.ThreeDPie;
                case Microsoft.Office.Core.XlChartType.xl3DPieExploded:
                    return ChartType.ThreeDPieExploded;
                // These last four raw values produce Combination, Custom, Automatic and None. None
                // is an explicit result for its own value and is not the same as Unknown. A caller
                // testing for Unknown to detect unmapped input will not catch these four, and one
                // testing for None will not catch unmatched values.
                case (Microsoft.Office.Core.XlChartType)(-4111):
                    return ChartType.Combination;
                case (Microsoft.Office.Core.XlChartType)(-4114):
                    return ChartType.Custom;
                case (Microsoft.Office.Core.XlChartType)(-4105):
                    return ChartType.Automatic;
                case (Microsoft.Office.Core.XlChartType)(-4142):
                    return ChartType.None;
                // Any integer not matched above, including the gaps between the numeric labels,
                // returns Unknown. Nothing in this method throws, so a caller that needs to know
                // about unmapped chart types has to test for Unknown itself.
                default:
                    return ChartType.Unknown;
            }
        }

        /// <summary>Converts the chart axis type from an Office interop enum to a chart axis type from the Extractor</summary>
        /// <param name="value"><see cref="Microsoft.Office.Interop.PowerPoint.XlAxisType"/></param>
        /// <returns><see cref="ChartAxisType"/></returns>
        internal static ChartAxisType ConvertAxisType(Microsoft.Office.Interop.PowerPoint.XlAxisType value)
        {
            // Category, value and series axes map one-to-one by name. Unknown is returned only for
            // values outside these three, so no named interop member ever produces Unknown here.
            switch (value)
            {
                case Microsoft.Office.Interop.PowerPoint.XlAxisType.xlCategory:
                    return ChartAxisType.Category;
                case Microsoft.Office.Interop.PowerPoint.XlAxisType.xlValue:
                    return ChartAxisType.Value;
                case Microsoft.Office.Interop.PowerPoint.XlAxisType.xlSeriesAxis:
                    return ChartAxisType.SeriesAxis;
                default:
                    return ChartAxisType.Unknown;
            }
        }

        /// <summary>Converts the chart axis group from an Office interop enum to a chart axis group from the Extractor</summary>
        /// <param name="value"><see cref="Microsoft.Office.Interop.PowerPoint.XlAxisGroup"/></param>
        /// <returns><see cref="ChartAxisGroup"/></returns>
        internal static ChartAxisGroup ConvertAxisGroup(Microsoft.Office.Interop.PowerPoint.XlAxisGroup value)
        {
            // Only the primary and secondary groups exist as cases. Any other integer cast into
            // XlAxisGroup returns Unknown, so the result is not guaranteed to be Primary or
            // Secondary.
            switch (value)
            {
                case Microsoft.Office.Interop.PowerPoint.XlAxisGroup.xlPrimary:
                    return ChartAxisGroup.Primary;

                case Microsoft.Office.Interop.PowerPoint.XlAxisGroup.xlSecondary:
                    return ChartAxisGroup.Secondary;

                default:
                    return ChartAxisGroup.Unknown;
            }
        }
        
        /// <summary>Converts the chart category type from an Office interop enum to a chart category type from the Extractor</summary>
        /// <param name="value"><see cref="Microsoft.Office.Interop.PowerPoint.XlCategoryType"/></param>
        /// <returns><see cref="ChartCategoryType"/></returns>
        internal static ChartCategoryType ConvertCategoryType(Microsoft.Office.Interop.PowerPoint.XlCategoryType value)
        {
            // Automatic, category and time scales are mapped by name. AutomaticScale is a real
            // result for its own interop member and is distinct from Unknown, which is reserved
            // for values that none of the three labels match.
            switch (value)
            {
                case Microsoft.Office.Interop.PowerPoint.XlCategoryType.xlAutomaticScale:
                    return ChartCategoryType.AutomaticScale;
                
                case Microsoft.Office.Interop.PowerPoint.XlCategoryType.xlCategoryScale:
                    return ChartCategoryType.CategoryScale;
                
                case Microsoft.Office.Interop.PowerPoint.XlCategoryType.xlTimeScale:
                    return ChartCategoryType.TimeScale;
                
                default:
                    return ChartCategoryType.Unknown;
            }
        }

        /// <summary>Converts the chart scale type from an Office interop enum to a chart scale type from the Extractor</summary>
        /// <param name="value"><see cref="Microsoft.Office.Interop.PowerPoint.XlScaleType"/></param>
        /// <returns><see cref="ChartScaleType"/></returns>
        internal static ChartScaleType ConvertScaleType(Microsoft.Office.Interop.PowerPoint.XlScaleType value)
        {
            // Linear and logarithmic are the only mapped scales; for example, xlScaleLogarithmic
            // returns Logarithmic. Any other value returns Unknown rather than defaulting to
            // Linear.
            switch (value)
            {
                case Microsoft.Office.Interop.PowerPoint.XlScaleType.xlScaleLinear:
                    return ChartScaleType.Linear;

                case Microsoft.Office.Interop.PowerPoint.XlScaleType.xlScaleLogarithmic:
                    return ChartScaleType.Logarithmic;               

                default:
                    return ChartScaleType.Unknown;                    
            }
        }

        /// <summary>
        /// Converts the legend position from the Office interop enum to the Extractor's legend
        /// position. Custom is mapped to its own member alongside the five fixed positions, so it
        /// never collapses into Unknown; only values outside these six labels return Unknown.
        /// </summary>
        internal static ChartLegendPosition ConvertLegendPosition(Microsoft.Office.Interop.PowerPoint.XlLegendPosition value)
        {
            switch (value)
            {
                case Microsoft.Office.Interop.PowerPoint.XlLegendPosition.xlLegendPositionCustom:
                    return ChartLegendPosition.Custom;
                
                case Microsoft.Office.Interop.PowerPoint.XlLegendPosition.xlLegendPositionBottom:
                    return ChartLegendPosition.Bottom;
                
                case Microsoft.Office.Interop.PowerPoint.XlLegendPosition.xlLegendPositionCorner:
                    return ChartLegendPosition.Corner;
                
                case Microsoft.Office.Interop.PowerPoint.XlLegendPosition.xlLegendPositionLeft:
                    return ChartLegendPosition.Left;
                
                case Microsoft.Office.Interop.PowerPoint.XlLegendPosition.xlLegendPositionRight:
                    return ChartLegendPosition.Right;
                
                case Microsoft.Office.Interop.PowerPoint.XlLegendPosition.xlLegendPositionTop:
                    return ChartLegendPosition.Top;
                
                default:
                    return ChartLegendPosition.Unknown;                    
            }
        }

        /// <summary>Converts the chart bar shape from an Office interop enum to a chart bar shape from the Extractor</summary>
        /// <param name="value"><see cref="Microsoft.Office.Interop.PowerPoint.XlBarShape"/></param>
        /// <returns><see cref="ChartBarShape"/></returns>
        internal static ChartBarShape ConvertBarShape(Microsoft.Office.Interop.PowerPoint.XlBarShape value)
        {
            // Each of the six shapes maps to a schema member of the same name. The ToPoint and
            // ToMax variants of cone and pyramid stay separate: xlConeToMax returns ConeToMax, not
            // ConeToPoint. Other values return Unknown.
            switch (value)
            {
                case Microsoft.Office.Interop.PowerPoint.XlBarShape.xlBox:
                    return ChartBarShape.Box;

                case Microsoft.Office.Interop.PowerPoint.XlBarShape.xlConeToPoint:
                    return ChartBarShape.ConeToPoint;

                case Microsoft.Office.Interop.PowerPoint.XlBarShape.xlConeToMax:
                    return ChartBarShape.ConeToMax;

                case Microsoft.Office.Interop.PowerPoint.XlBarShape.xlCylinder:
                    return ChartBarShape.Cylinder;

                case Microsoft.Office.Interop.PowerPoint.XlBarShape.xlPyramidToPoint:
                    return ChartBarShape.PyramidToPoint;

                case Microsoft.Office.Interop.PowerPoint.XlBarShape.xlPyramidToMax:
                    return ChartBarShape.PyramidToMax;

                default:
                    return ChartBarShape.Unknown;
            }
        }

        /// <summary>Converts the XlRowCol from an Office interop enum to a row/column from the Extractor</summary>
        /// <param name="value"><see cref="Microsoft.Office.Interop.PowerPoint.XlRowCol"/></param>
        /// <returns><see cref="Core.Schema.Enums.RowCol"/></returns>
        public static Core.Schema.Enums.RowCol ConvertPlotBy(Microsoft.Office.Interop.PowerPoint.XlRowCol value)
        {
            // Declared public, but because the containing class is internal, the method is still
            // reachable only from within this assembly. The return type is spelled
            // Core.Schema.Enums.RowCol while the returns use the short RowCol from the using
            // directive. Both must name the same type, since one enum type does not convert to
            // another.
            switch (value)
            {
                case Microsoft.Office.Interop.PowerPoint.XlRowCol.xlRows:
                    return RowCol.Rows;

                case Microsoft.Office.Interop.PowerPoint.XlRowCol.xlColumns:
                    return RowCol.Columns;

                default:
                    return RowCol.Unknown;
            }
        }

        /// <summary>
        /// Converts how the chart treats empty data cells from the interop enum to the Extractor's
        /// enum. Not plotted, zero and interpolated are each mapped by name. A value outside these
        /// three returns Unknown rather than being treated as any of them.
        /// </summary>
        public static DisplayBlanksAs ConvertDisplayBlanksAs(Microsoft.Office.Interop.PowerPoint.XlDisplayBlanksAs value)
        {
            switch (value)
            {
                case Microsoft.Office.Interop.PowerPoint.XlDisplayBlanksAs.xlNotPlotted:
                    return DisplayBlanksAs.NotPlotted;
                case Microsoft.Office.Interop.PowerPoint.XlDisplayBlanksAs.xlZero:
                    return DisplayBlanksAs.Zero;
                case Microsoft.Office.Interop.PowerPoint.XlDisplayBlanksAs.xlInterpolated:
                    return DisplayBlanksAs.Interpolated;
                default:
                    return DisplayBlanksAs.Unknown;
            }
        }
    }
}
