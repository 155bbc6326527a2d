/*
 * Wraps a chart so drawing tools can ask it for a mode number, the frequency to use and the
 * tickers to bind to, without knowing the chart's concrete type. A static factory picks one of
 * three private subclasses by runtime type, and each subclass supplies only GetMode. The shared
 * members read the wrapped chart directly.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
	public abstract class DrawingToolsIcsChartWrapper
	{
		private class DrawingToolsSpreadChartWrapper : DrawingToolsIcsChartWrapper
		{
			public DrawingToolsSpreadChartWrapper(ICS_SpreadChart chart) : base(chart) { }

			public override int GetMode()
			{
				// The spread option enum is returned as its integer value.
				return (int)((ICS_SpreadChart)this.Chart).SpreadOption;
			}
		}

		private class DrawingToolsPriceChartWrapper : DrawingToolsIcsChartWrapper
		{
			public DrawingToolsPriceChartWrapper(ICS_PriceChart chart) : base(chart) { }

			public override int GetMode()
			{
				return (int)((ICS_PriceChart)Chart).DataMode;
			}
		}

		private class DrawingToolsYieldCurveChartWrapper : DrawingToolsIcsChartWrapper
		{
			public DrawingToolsYieldCurveChartWrapper(YieldCurveChart chart) : base(chart) { }

			public override int GetMode()
			{
				// Yield curve charts have no mode here, so this always returns 0.
				return 0;
			}
		}

		public abstract int GetMode();

		protected DrawingToolsIcsChartWrapper(ICS_Chart chart)
		{
			Contract.Requires(chart != null);
			Chart = chart;
		}

		public FrequencySetting GetRelevantFrequency()
		{
			// If any series on the chart uses tick frequency, Ticks is returned; otherwise the
			// chart's own frequency is used.
			var tickSeries = Chart.SeriesObjects.FirstOrDefault(s => s.Frequency == FrequencySetting.Ticks);
			if (tickSeries != null)
			{
				return tickSeries.Frequency;
			}
			return Chart.Frequency;
		}

		public virtual IEnumerable<string> GetActiveTicker()
		{
			ICollection<string> tickers = new System.Collections.ObjectModel.Collection<string>();
			// When the chart cannot accept identifiers, a fixed marker string comes first and the
			// result has two entries; otherwise it holds only the primary ticker.
			if (!Chart.CanAcceptIdentifiers)
			{
				tickers.Add("DRAWINGTOOLSTICKERUNACCEPTABLEAFFINITY");
			}
			tickers.Add(Chart.PrimaryTicker);
			return tickers;
		}

		public ICS_Chart Chart
		{
			get;
			private set;
		}

		public static DrawingToolsIcsChartWrapper CreateDrawingToolsIcsChartWrapper(ICS_Chart icsChart)
		{
			// Types are tested in this order and the first match wins. An unsupported type is
			// logged and then rejected with InvalidOperationException, and a null chart fails at
			// GetType with NullReferenceException.
			if (icsChart as ICS_SpreadChart != null)
			{
				return new DrawingToolsSpreadChartWrapper(icsChart as ICS_SpreadChart);
			}
			if (icsChart as ICS_PriceChart != null)
			{
				return new DrawingToolsPriceChartWrapper(icsChart as ICS_PriceChart);
			}
			if (icsChart as YieldCurveChart != null)
			{
				return new DrawingToolsYieldCurveChartWrapper(icsChart as YieldCurveChart);
			}
			var message = "Trying to assign an unknown/unsupported chart subclass into the drawing tools manager: " + icsChart.GetType();
			AtlasLogger.Error(message);
			throw new InvalidOperationException(message);
		}
	}
}
