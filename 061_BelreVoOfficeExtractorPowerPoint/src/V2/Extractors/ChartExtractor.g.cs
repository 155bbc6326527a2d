using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    using Core = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
    public static class ChartExtractor
    {
        internal static Core.Chart ExtractChart(ICachedChart cached, ChartQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledChartWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            var result = new Core.Chart
            {
                ChartType = query.ChartType == true ? cached.ChartType : null,
                ChartStyle = query.ChartStyle == true ? cached.ChartStyle : null,
                HasTitle = query.HasTitle == true ? cached.HasTitle : null,
                HasLegend = query.HasLegend == true ? cached.HasLegend : null,
                HasDataTable = query.HasDataTable == true ? cached.HasDataTable : null,
                Elevation = query.Elevation == true ? cached.Elevation : null,
                Rotation = query.Rotation == true ? cached.Rotation : null,
                Perspective = query.Perspective == true ? cached.Perspective : null,
                BarShape = query.BarShape == true ? cached.BarShape : null,
                PlotBy = query.PlotBy == true ? cached.PlotBy : null,
                DisplayBlanksAs = query.DisplayBlanksAs == true ? cached.DisplayBlanksAs : null,
                ShowDataLabelsOverMaximum = query.ShowDataLabelsOverMaximum == true ? cached.ShowDataLabelsOverMaximum : null,
                ChartGroupCount = query.ChartGroupCount == true ? cached.ChartGroupCount : null,

                Title = ExtractChartTitle(cached.Title, query.Title),
                Legend = ExtractChartLegend(cached.Legend, query.Legend),
                PlotArea = ExtractChartPlotArea(cached.PlotArea, query.PlotArea),
                ChartArea = ExtractChartArea(cached.ChartArea, query.ChartArea),
                Axes = ExtractAxes(cached.Axes, query.Axes),

                ParentShape = ShapeExtractor.ExtractShape(cached.ParentShape, query.ParentShape),
            };

            return result;
        }

        private static Core.ChartTitle ExtractChartTitle(ICachedChartTitle cached, ChartTitleQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledChartTitleWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            var result = new Core.ChartTitle
            {
                Text = query.Text == true ? cached.Text : null,
            };

            return result;
        }

        private static Core.ChartLegend ExtractChartLegend(ICachedChartLegend cached, ChartLegendQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledChartLegendWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            var result = new Core.ChartLegend
            {
                Position = query.Position == true ? cached.Position : null,
                IncludeInLayout = query.IncludeInLayout == true ? cached.IncludeInLayout : null,

                Entries = ExtractLegendEntries(cached.Entries, query.Entries),
            };

            return result;
        }

        private static List<Core.ChartLegendEntry> ExtractLegendEntries(IReadOnlyList<ICachedChartLegendEntry> cachedEntries, ChartLegendEntryQuery query)
        {
            if (cachedEntries == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledChartLegendEntryWhere.From(query.Where);
            return cachedEntries.Where(cached => compiledWhere == null || compiledWhere.Matches(cached)).Select(cached => new Core.ChartLegendEntry
            {
                Index = query.Index == true ? cached.Index : null,

            }).ToList();
        }

        private static Core.ChartPlotArea ExtractChartPlotArea(ICachedChartPlotArea cached, ChartPlotAreaQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledChartPlotAreaWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            var result = new Core.ChartPlotArea
            {
                Top = query.Top == true ? cached.Top : null,
                Left = query.Left == true ? cached.Left : null,
                Width = query.Width == true ? cached.Width : null,
                Height = query.Height == true ? cached.Height : null,
                InsideTop = query.InsideTop == true ? cached.InsideTop : null,
                InsideLeft = query.InsideLeft == true ? cached.InsideLeft : null,
                InsideWidth = query.InsideWidth == true ? cached.InsideWidth : null,
                InsideHeight = query.InsideHeight == true ? cached.InsideHeight : null,
            };

            return result;
        }

        private static Core.ChartArea ExtractChartArea(ICachedChartArea cached, ChartAreaQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledChartAreaWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            var result = new Core.ChartArea
            {
                Top = query.Top == true ? cached.Top : null,
                Left = query.Left == true ? cached.Left : null,
                Width = query.Width == true ? cached.Width : null,
                Height = query.Height == true ? cached.Height : null,
            };

            return result;
        }

        private static List<Core.ChartAxis> ExtractAxes(IReadOnlyList<ICachedChartAxis> cachedAxes, ChartAxisQuery query)
        {
            if (cachedAxes == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledChartAxisWhere.From(query.Where);
            return cachedAxes.Where(cached => compiledWhere == null || compiledWhere.Matches(cached)).Select(cached => new Core.ChartAxis
            {
                Type = query.Type == true ? cached.Type : null,
                AxisGroup = query.AxisGroup == true ? cached.AxisGroup : null,
                CategoryType = query.CategoryType == true ? cached.CategoryType : null,
                HasTitle = query.HasTitle == true ? cached.HasTitle : null,
                AxisTitle = query.AxisTitle == true ? cached.AxisTitle : null,
                MinimumScale = query.MinimumScale == true ? cached.MinimumScale : null,
                MaximumScale = query.MaximumScale == true ? cached.MaximumScale : null,
                ScaleType = query.ScaleType == true ? cached.ScaleType : null,
                ReversePlotOrder = query.ReversePlotOrder == true ? cached.ReversePlotOrder : null,

            }).ToList();
        }
    }
}
