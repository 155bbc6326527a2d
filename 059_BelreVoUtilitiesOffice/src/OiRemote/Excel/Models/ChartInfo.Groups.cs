/*
 * Serializes an Excel chart's JSON path and the settings of each of its chart groups. Path returns
 * the chart's JsonPath, or an empty string when From or its Chart is null, and it discards any
 * value that is assigned to it. ChartGroups is rebuilt on every read. It walks the interop chart's
 * groups and copies each property into a new ChartGroupInfo.
 */
using System;
using System.Collections.Generic;
using BrowserWindow.Office.Excel.Models;
using BelreVo.Interop.OmigraphixForOffice;
using BelreVo.Utilities.Office.OiRemote.Excel.Services;
using BelreVo.Utilities.Office.OiRemote.Workbook;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Exposes the Chart properties
    /// </summary>
    public partial class ChartInfo : IWorkbookObject
    {
        /// <summary>
        /// The JSON path property name
        /// </summary>
        [JsonProperty(PropertyName = "path")]
        public string Path
        {
            get => this.From?.Chart?.JsonPath ?? "";
            // ReSharper disable once ValueParameterNotUsed
            set { }
        }

        /// <summary>
        /// Chart groups hold the settings of the chart's groups
        /// </summary>
        [JsonProperty(PropertyName = "groups")]
        public List<ChartGroupInfo> ChartGroups
        {
            get
            {
                var groupsList = new List<ChartGroupInfo>();
                // Unlike Path, this getter requires From and From.Chart to be non-null.
                var centralGroupObj = this.From.Chart.chart;
                // The count is read once, before the loop, and it fixes how many groups are
                // visited.
                int groupCount = centralGroupObj.ChartGroups().Count;

                for (var i = 0; i < groupCount; i++)
                {
                    // The interop collection is 1-based, so i = 0 fetches group 1.
                    var groupObj = centralGroupObj.ChartGroups(i + 1);
                    ////see https://docs.microsoft.com/en-us/office/vba/api/excel.chart.chartgroups
                    var gi = new ChartGroupInfo {Index = i};
                    // Each property has its own TryRead call, which takes a getter lambda over the
                    // interop group and an assignment lambda into gi.
                    ChartStyleReader.TryRead(() => groupObj.GapWidth,             v => gi.GapWidth = v);
                    ChartStyleReader.TryRead(() => groupObj.Overlap,               v => gi.Overlap = v);
                    ChartStyleReader.TryRead(() => groupObj.VaryByCategories, v => gi.VaryByCategories = v);
                    ChartStyleReader.TryRead(() => groupObj.FirstSliceAngle,  v => gi.FirstSliceAngle = v);
                    ChartStyleReader.TryRead(() => groupObj.DoughnutHoleSize, v => gi.DoughnutHoleSize = v );
                    // The getter casts the raw interop value to the enum type before it is handed
                    // to the assignment; SplitValue and the later enums work the same way.
                    ChartStyleReader.TryRead(() => (XlChartSplitType)groupObj.SplitType,      v => gi.SplitType = v);
                    ChartStyleReader.TryRead(() => (double)groupObj.SplitValue,  v => gi.SplitValue = v);
                    ChartStyleReader.TryRead(() => groupObj.SecondPlotSize, v => gi.SecondPlotSize = v);
                    ChartStyleReader.TryRead(() => groupObj.BubbleScale, v => gi.BubbleScale = v);
                    ChartStyleReader.TryRead(() => groupObj.ShowNegativeBubbles, v => gi.ShowNegativeBubbles = v);
                    ChartStyleReader.TryRead(() => (XlSizeRepresents)groupObj.SizeRepresents, v => gi.SizeRepresents = v);
                    ChartStyleReader.TryRead(() => groupObj.HasSeriesLines, v => gi.HasSeriesLines = v);
                    ChartStyleReader.TryRead(() => groupObj.HasDropLines, v => gi.HasDropLines = v);
                    ChartStyleReader.TryRead(() => groupObj.HasHiLoLines, v => gi.HasHiLoLines = v);
                    ChartStyleReader.TryRead(() => groupObj.HasUpDownBars, v => gi.HasUpDownBars = v);
                    ChartStyleReader.TryRead(() => (XlAxisGroup)groupObj.AxisGroup, v => gi.AxisGroup = v);
                    groupsList.Add(gi);
                }

                // When the chart has zero groups, the result is an empty list rather than null.
                return groupsList;

            }
        }

    }
}
