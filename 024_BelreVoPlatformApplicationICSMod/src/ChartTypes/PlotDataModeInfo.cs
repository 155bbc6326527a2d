/*
 * Describes how a chart series is plotted: absolute, indexed or relative. It pairs that mode with
 * the index settings and the relative-to-benchmark settings it may use. Instances are immutable
 * once built: all properties have private setters and are set only by factory methods and With,
 * which returns a modified copy. The element conversions turn an instance into a template element
 * and back. Enum values are written as their XML-name attribute strings, and the index date is
 * written as JSON. Reading parses those strings back, and the date is read with
 * ContextRelativeDateConverter.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes
{
	#region PlotDataModeInfo

	public class PlotDataModeInfo : IEquatable<PlotDataModeInfo>
	{
		/// <summary>
		/// The index date is stored as a JSON string; the reverse factory below deserializes it
		/// with a custom converter.
		/// </summary>
		public static IcsChartTemplateLib.PlotDataModeInfo CreatePlotDataModeInfoElement(PlotDataModeInfo plotDataModeInfo)
		{
			return new IcsChartTemplateLib.PlotDataModeInfo()
			{
				DataModeSelection = plotDataModeInfo.DataModeSelection.GetAttribute<XMLNameAttribute>().Name,

				IndexCustomTicker = plotDataModeInfo.IndexInfo.CustomTicker,
				IndexDate = JsonConvert.SerializeObject(plotDataModeInfo.IndexInfo.GetContextStartDate()),
				IndexValue = plotDataModeInfo.IndexInfo.Value,
				IndexValueType = plotDataModeInfo.IndexInfo.ValueType.GetAttribute<XMLNameAttribute>().Name,

				RelativeCustomTicker = plotDataModeInfo.RelativeInfo.CustomTicker,
				RelativeValueType = plotDataModeInfo.RelativeInfo.ValueType.GetAttribute<XMLNameAttribute>().Name,
			};
		}

		/// <summary>
		/// The default is absolute mode, an index of 100 anchored at the chart start date, and a
		/// relative setting using the index with an empty ticker.
		/// </summary>
		public static PlotDataModeInfo CreateAbsolutePlotDataInfo()
		{
			return new PlotDataModeInfo()
			{
				DataModeSelection = General.PlotDataModeOptions.Absolute,
				IndexInfo = IndexInfo.CreateDefaultIndexInfo(),
				RelativeInfo = RelativeInfo.UseIndex(string.Empty)
			};
		}

		public static PlotDataModeInfo CreatePlotDataInfo(PlotDataModeOptions dataMode, IndexInfo indexInfo, RelativeInfo relativeInfo)
		{
			return new PlotDataModeInfo()
			{
				DataModeSelection = dataMode,
				IndexInfo = indexInfo,
				RelativeInfo = relativeInfo
			};
		}

		public static PlotDataModeInfo CreatePlotDataInfo(IcsChartTemplateLib.PlotDataModeInfo plotDataModeInfoElement)
		{
			var date = JsonConvert.DeserializeObject<ContextRelativeDate>(plotDataModeInfoElement.IndexDate, new ContextRelativeDateConverter());
			var indexInfo = IndexInfo.CreateIndexInfo(
				IndexInfo.ParseIndexValueType(plotDataModeInfoElement.IndexValueType),
				plotDataModeInfoElement.IndexValue,
				date,
				plotDataModeInfoElement.IndexCustomTicker);

			RelativeInfo relativeInfo;
			// Each recognised relative type is rebuilt through its own factory from the stored
			// custom ticker. Any other value throws instead of falling back to a default.
			switch (RelativeInfo.ParseRelativeValueType(plotDataModeInfoElement.RelativeValueType))
			{
				case RelativeValueType.DivideByBenchmark:
					relativeInfo = RelativeInfo.DivideByBenchmark(plotDataModeInfoElement.RelativeCustomTicker);
					break;

				case RelativeValueType.SubtractbyBenchmark:
					relativeInfo = RelativeInfo.SubtractBenchmark(plotDataModeInfoElement.RelativeCustomTicker);
					break;

				case RelativeValueType.UseIndexValueAndDate:
					relativeInfo = RelativeInfo.UseIndex(plotDataModeInfoElement.RelativeCustomTicker);
					break;
				default:
					throw new InvalidOperationException("RelativeValueType not handled");
			}
			return new PlotDataModeInfo()
			{
				DataModeSelection = ParsePlotDataModeOptions(plotDataModeInfoElement.DataModeSelection),
				IndexInfo = indexInfo,
				RelativeInfo = relativeInfo
			};
		}

		/// <summary>
		/// The private constructor keeps creation inside the factories and With.
		/// </summary>
		PlotDataModeInfo()
		{

		}

		public General.PlotDataModeOptions DataModeSelection { get; private set; }
		public IndexInfo IndexInfo { get; private set; }
		public RelativeInfo RelativeInfo { get; private set; }

		/// <summary>
		/// On an unhandled option, dataMode is left as ABS_MODE and the method returns false. For
		/// example, Relative gives REL_MODE and true.
		/// </summary>
		public static bool GetDataModeFromPlotDataModeOptions(General.PlotDataModeOptions plotDataModeOptions, out General.DataMode dataMode)
		{
			dataMode = DataMode.ABS_MODE;
			bool didSet = true;
			switch (plotDataModeOptions)
			{
				case PlotDataModeOptions.Index:
					dataMode = DataMode.IND_MODE;
					break;
				case PlotDataModeOptions.Absolute:
					dataMode = DataMode.ABS_MODE;
					break;
				case PlotDataModeOptions.Relative:
					dataMode = DataMode.REL_MODE;
					break;
				default:
					didSet = false;
					break;
			}
			return didSet;
		}

		/// <summary>
		/// Enum values are compared by exact string match against each value's XML-name attribute,
		/// in enum order.
		/// </summary>
		public static PlotDataModeOptions ParsePlotDataModeOptions(string xmlName)
		{
			foreach (var plotDataMode in typeof(PlotDataModeOptions).EnumAsEnumerable<PlotDataModeOptions>())
			{
				if (xmlName == plotDataMode.GetAttribute<XMLNameAttribute>().Name)
				{
					return plotDataMode;
				}
			}
			return PlotDataModeOptions.Absolute;
		}

		public override bool Equals(object other)
		{
			if (other == null)
			{
				return false;
			}
			if (ReferenceEquals(this, other))
			{
				return true;
			}
			if (GetType() != other.GetType())
			{
				return false;
			}
			return Equals((PlotDataModeInfo)other);
		}

		public bool Equals(PlotDataModeInfo other)
		{
			// Equality needs equal mode, equal index settings and equal relative settings.
			// EqualsIgnoringRelativeInfo lets callers compare without the relative part.
			return this.EqualsIgnoringRelativeInfo(other) && this.RelativeInfo.Equals(other.RelativeInfo);
		}

		public bool EqualsIgnoringRelativeInfo(PlotDataModeInfo other)
		{
			return DataModeSelection == other.DataModeSelection&& this.IndexInfo.Equals(other.IndexInfo);
		}

		public override int GetHashCode()
		{
			// The three hashes are combined with XOR, so values that are equal under Equals
			// produce equal hashes.
			return DataModeSelection.GetHashCode() ^ this.IndexInfo.GetHashCode() ^ this.RelativeInfo.GetHashCode();
		}

		/// <summary>
		/// Each null argument keeps the current value. For example, With(indexInfo: x) copies the
		/// mode and relative settings and replaces only the index settings.
		/// </summary>
		public PlotDataModeInfo With(PlotDataModeOptions? dataModeSelection = null, IndexInfo indexInfo = null, RelativeInfo relativeInfo = null)
		{
			var result = new PlotDataModeInfo();
			result.DataModeSelection = dataModeSelection ?? DataModeSelection;
			result.IndexInfo = indexInfo ?? this.IndexInfo;
			result.RelativeInfo = relativeInfo ?? this.RelativeInfo;
			return result;
		}
	}

	#endregion

	#region IndexInfo

	/// <summary>
	/// Holds the index settings: the value type, the value, a custom ticker and a context-relative
	/// start date. The date is kept in a private field and read through GetContextStartDate.
	/// </summary>
	public class IndexInfo : IEquatable<IndexInfo>
	{
		ContextRelativeDate _date;

		IndexInfo()
		{

		}

		public static double DefaultIndexValue()
		{
			return 100.0;
		}

		/// <summary>
		/// The ChartStartDate date is a placeholder; GetFqlCompliantStartDate replaces it with the
		/// state's actual start date.
		/// </summary>
		public static IndexInfo CreateDefaultIndexInfo()
		{
			return new IndexInfo()
			{
				ValueType = IndexValueType.Value,
				Value = IndexInfo.DefaultIndexValue(),
				_date = new ContextRelativeDate(ContextRelativeDateEnum.ChartStartDate),
				CustomTicker = string.Empty
			};
		}

		public static IndexInfo CreateIndexInfo(IndexValueType type, double value, ContextRelativeDate date, string ticker)
		{
			return new IndexInfo()
			{
				ValueType = type,
				Value = value,
				_date = date,
				CustomTicker = ticker
			};
		}

		/// <summary>
		/// Substitutes the state's start date when the stored date is the chart-start placeholder,
		/// then lets the chart adjust whichever date was chosen.
		/// </summary>
		public ContextRelativeDate GetFqlCompliantStartDate(ICS_State state)
		{
			ContextRelativeDate result;
			if (_date.DateEnum == ContextRelativeDateEnum.ChartStartDate)
			{
				result = state.StartDate;
			}
			else
			{
				result = _date;
			}
			return state.GetIcsChart().AdjustGivenDate(result);
		}

		public ContextRelativeDate GetContextStartDate()
		{
			return _date;
		}

		/// <summary>
		/// Unlike ParsePlotDataModeOptions, an unknown name throws InvalidOperationException
		/// instead of returning a default.
		/// </summary>
		public static IndexValueType ParseIndexValueType(string xmlName)
		{
			foreach (var ivt in typeof(IndexValueType).EnumAsEnumerable<IndexValueType>())
			{
				if (xmlName == ivt.GetAttribute<XMLNameAttribute>().Name)
				{
					return ivt;
				}
			}
			throw new InvalidOperationException("IndexValueType type not recognized");
		}

		public IndexValueType ValueType { get; private set; }
		public double Value { get; private set; }
		public string CustomTicker { get; private set; }

		public override bool Equals(object other)
		{
			if (other == null)
			{
				return false;
			}
			if (ReferenceEquals(this, other))
			{
				return true;
			}
			if (GetType() != other.GetType())
			{
				return false;
			}
			return Equals((IndexInfo)other);
		}

		public bool Equals(IndexInfo other)
		{
			// The stored date takes part in equality, so two otherwise equal index settings with
			// different dates are not equal.
			return ValueType == other.ValueType && GetContextStartDate().Equals(other.GetContextStartDate()) && Value == other.Value && CustomTicker == other.CustomTicker;
		}

		public override int GetHashCode()
		{
			return ValueType.GetHashCode() ^ GetContextStartDate().GetHashCode() ^ Value.GetHashCode() ^ CustomTicker.GetHashCode();
		}
	}

	#endregion
}
