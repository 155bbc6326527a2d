/*
 * Reads individual chart settings from a COM chart object through dynamic late binding and stores
 * them on this.bqa. Readers and setters come in pairs: each Read method pulls one property off
 * this.chart and casts it to an int, an interop enum or a plain object, and the matching Set
 * method assigns that value, wrapped in a nullable where the target is typed. ReadLegend builds a
 * ChartLegendInfo and fills its position, font, layout flag and entries only when the chart
 * reports a legend.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public partial class ChartInfo : IWorkbookObject
    {
		private sealed partial class jk
		{
			internal object IsExcelApplication()
			{
				dynamic chartObject = this.chart;
				// The dynamic comparison result is returned as object, so callers get a boxed bool
				// rather than a typed one.
				return chartObject.Application.Name == "Microsoft Excel";
			}

			internal void SetTitle(ChartTitleInfo v)
			{
				this.bqa.Title = v;
			}

			internal int ReadChartStyle()
			{
				dynamic chartObject = this.chart;
				return (int)chartObject.ChartStyle;
			}

			internal void SetChartStyle(int v)
			{
				this.bqa.ChartStyle = new int?(v);
			}

			internal int ReadChartColor()
			{
				dynamic chartObject = this.chart;
				return (int)chartObject.ChartColor;
			}

			internal void SetChartColorIndex(int v)
			{
				this.bqa.ChartColorIndex = new int?(v);
			}

			internal ChartLegendInfo ReadLegend()
			{
				ChartInfo.jr legendScope = new ChartInfo.jr();
				legendScope.bvx = this;
				dynamic chartObject = this.chart;
				ChartLegendInfo legend = new ChartLegendInfo();
				legend.HasLegend = chartObject.HasLegend;
				legendScope.l = legend;
				// When HasLegend is false the returned legend carries only HasLegend, with every
				// other member left at its default.
				if (chartObject.HasLegend)
				{
					ChartInfo.js entryScope = new ChartInfo.js();
					entryScope.bvz = legendScope;
					// The COM value is cast to XlLegendPosition and then wrapped in a nullable so
					// it fits the optional Position property.
					entryScope.bvz.l.Position = new Microsoft.Office.Interop.Excel.XlLegendPosition?((Microsoft.Office.Interop.Excel.XlLegendPosition)chartObject.Legend.Position);
					// The Func is cached in this.bqd on first use, so later ReadLegend calls reuse
					// the same delegate instead of allocating a new one.
					ChartStyleReader.TryRead<object>(this.bqd ?? (this.bqd = new Func<object>(this.ReadLegendIncludeInLayout)), new Action<object>(entryScope.bvz.bvy));
					ChartLegendInfo legendWithFont = entryScope.bvz.l;
					legendWithFont.Font = ChartStyleReader.ReadFont(chartObject.Legend.Font);
					entryScope.entries = new List<ChartLegendEntryInfo>();
					ChartStyleReader.TryRead<bool>(new Func<bool>(entryScope.bwa), ChartInfo.jj.bpu ?? (ChartInfo.jj.bpu = new Action<bool>(ChartInfo.jj.bpt.bpx)));
					// LegendEntries is assigned only when the list is non-empty; a legend with
					// zero entries keeps its default.
					if (entryScope.entries.Count > 0)
					{
						entryScope.bvz.l.LegendEntries = entryScope.entries;
					}
				}
				return legendScope.l;
			}

			internal object ReadLegendIncludeInLayout()
			{
				dynamic chartObject = this.chart;
				return chartObject.Legend.IncludeInLayout;
			}

			internal void SetLegend(ChartLegendInfo v)
			{
				this.bqa.Legend = v;
			}

			internal Microsoft.Office.Interop.Excel.XlRowCol ReadPlotBy()
			{
				dynamic chartObject = this.chart;
				return (Microsoft.Office.Interop.Excel.XlRowCol)chartObject.PlotBy;
			}

			internal void SetPlotBy(Microsoft.Office.Interop.Excel.XlRowCol v)
			{
				this.bqa.PlotBy = new Microsoft.Office.Interop.Excel.XlRowCol?(v);
			}

			internal Microsoft.Office.Interop.Excel.XlDisplayBlanksAs ReadDisplayBlanksAs()
			{
				dynamic chartObject = this.chart;
				return (Microsoft.Office.Interop.Excel.XlDisplayBlanksAs)chartObject.DisplayBlanksAs;
			}

			internal void SetDisplayBlanksAs(Microsoft.Office.Interop.Excel.XlDisplayBlanksAs v)
			{
				this.bqa.DisplayBlanksAs = new Microsoft.Office.Interop.Excel.XlDisplayBlanksAs?(v);
			}

			internal object ReadPlotVisibleOnly()
			{
				dynamic chartObject = this.chart;
				return chartObject.PlotVisibleOnly;
			}

			internal void SetPlotVisibleOnly(object v)
			{
				// Routing v through dynamic makes the assignment convert at runtime to the
				// property's declared type, rather than failing at compile time on object.
				dynamic value = v;
				this.bqa.PlotVisibleOnly = value;
			}

			internal object ReadHasDataTable()
			{
				dynamic chartObject = this.chart;
				return chartObject.HasDataTable;
			}

			internal void SetHasDataTable(object v)
			{
				dynamic value = v;
				this.bqa.HasDataTable = value;
			}
		}
	}
}
