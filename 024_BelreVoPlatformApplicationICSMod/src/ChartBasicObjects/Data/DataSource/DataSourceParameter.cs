/*
 * Holds a set of readonly data source settings: start and end dates, frequency, currency, color
 * parameters, a fill-empty-bins flag and two string maps. The constructor copies both maps and
 * then writes four reserved variables from the dates, frequency and currency, so those entries
 * always match the fields. Copy and With create new instances through the same constructor, so
 * each instance has its own maps.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
	public class DataSourceParameter
	{
		public readonly ContextRelativeDate StartDate = ContextRelativeDate.Default;
		public readonly ContextRelativeDate EndDate = ContextRelativeDate.Default;

		public readonly FrequencySetting Frequency;
		public readonly ColorParameters ColorParams;
		public readonly string Currency;

		/// <summary>
		/// The field is readonly, but the dictionary it holds can still change; it is a private
		/// copy made by the constructor, so changes to it never reach the caller's map.
		/// </summary>
		public readonly IDictionary<string, string> Variables;
		public readonly IDictionary<string, string> DataMapping;

		public readonly bool FillEmptyBins;

		public DataSourceParameter (ContextRelativeDate sd, ContextRelativeDate ed,
		                            FrequencySetting freq, string curr,
		                            IDictionary<string, string> variables,
		                            IDictionary<string, string> dataMapping, bool fillEmptyBins, ColorParameters colorParams = default(ColorParameters))
		{
			// The preconditions cover the dates, frequency, currency and both maps; colorParams is
			// a value type with a default and is not checked.
			Contract.Requires (sd != null);
			Contract.Requires (ed != null);
			Contract.Requires (freq != null);
			Contract.Requires (curr != null);

			Contract.Requires (variables != null);
			Contract.Requires (dataMapping != null);

			StartDate = sd;
			EndDate = ed;
			Frequency = freq;
			Currency = curr;
			Variables = new Dictionary<string, string> (variables);
			DataMapping = new Dictionary<string, string> (dataMapping);
			FillEmptyBins = fillEmptyBins;
			ColorParams = colorParams;
			// This runs after the copy so the reserved keys overwrite caller values. For example,
			// a variables map holding varCCY = EUR with curr USD stores USD.
			SetVariables (sd, ed, freq, curr);
		}

		private void SetVariables (ContextRelativeDate sd, ContextRelativeDate ed, FrequencySetting freq, string curr)
		{
			Variables["varSD"] = sd.GetFqlCompliantString ();
			Variables["varED"] = ed.GetFqlCompliantString ();
			Variables["varFRQ"] = freq.ResolvedId;
			Variables["varCCY"] = curr;
		}

		public static DataSourceParameter Copy (DataSourceParameter para)
		{
			// No extra cloning is needed here because the constructor copies both maps itself.
			return new DataSourceParameter (para.StartDate, para.EndDate, para.Frequency, para.Currency, para.Variables, para.DataMapping, para.FillEmptyBins, para.ColorParams);
		}

		/// <summary>
		/// Each null argument keeps the current value, so With cannot set a field to null. Passing
		/// only curr gives an instance with the new currency and varCCY updated to match.
		/// </summary>
		public DataSourceParameter With (ContextRelativeDate sd = null, ContextRelativeDate ed = null, FrequencySetting freq = null, string curr = null, IDictionary<string, string> variables = null, IDictionary<string, string> dataMapping = null, bool? fillEmptyBins = null, ColorParameters? colorParams = null)
		{
			var _sd = sd ?? StartDate;
			var _ed = ed ?? EndDate;
			var _freq = freq ?? Frequency;
			var _curr = curr ?? Currency;
			var _vars = variables ?? Variables.ToDictionary (x => x.Key, x => x.Value);
			var _data = dataMapping ?? DataMapping.ToDictionary (x => x.Key, x => x.Value);
			var _fillEmptyBins = fillEmptyBins ?? FillEmptyBins;
			var _colorParams = colorParams ?? ColorParams;

			return new DataSourceParameter (_sd, _ed, _freq, _curr, _vars, _data, _fillEmptyBins, _colorParams);
		}
	}
}
