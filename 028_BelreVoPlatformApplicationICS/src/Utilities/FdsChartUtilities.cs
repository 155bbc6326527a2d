using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows.Media;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Linq;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Utilities
{
	public static class FdsChartUtilities
	{
		static readonly IDictionary<string, string> FrequencyTranslationMap = GenerateFrequencyTranslationMap();
		static private char AttributeDelimiter = '=';

		/// <summary>
		/// Maps report frequency codes to chart codes. Each base code D, W, M, Q, Y and SA maps to
		/// itself, with an A, C or F prefix, and with a TD suffix. For example, "CQ", "QTD" and "Q"
		/// all map to "Q".
		/// </summary>
		private static IDictionary<string, string> GenerateFrequencyTranslationMap()
		{
			var returnMap = new Dictionary<string, string>();

			var critFreqs = new List<string>
			{
				"D",
				"W",
				"M",
				"Q",
				"Y",
				"SA",
			};

			var excFreqs = new List<string>
			{
				"A",
				"C",
				"F",
			};

			foreach (var cf in critFreqs)
			{
				foreach (var ef in excFreqs)
				{
					returnMap.Add(ef + cf, cf);
				}

				returnMap.Add(cf + "TD", cf);
				returnMap.Add(cf, cf);
			}
			// Semi-annual codes are overridden after the loop, so every SA variant maps to "HY"
			// instead of "SA".
			returnMap["FSA"] = returnMap["SATD"] = returnMap["ASA"] = returnMap["CSA"] = returnMap["SA"] = "HY";

			return returnMap;
		}
        public static System.Windows.Media.Color GetSeriesColor(this int seriesNumber, BelreVo.Platform.Application.ICS.General.IChartWrapper chart)
        {
            Contract.Requires(chart != null, "null != chart");
            // A negative series number yields Transparent without querying the chart.
            return (seriesNumber >= 0)
                ? FdsChartAttributeValueToColor(chart.GetAttribute<int>(String.Empty, GetFlags.GET_NO_FLAGS, string.Format("SeriesColor{0}", seriesNumber)))
                : System.Windows.Media.Colors.Transparent;
        }

        /// <summary>
        /// Returns the distinct colours of the first 16 series. Duplicate colours collapse because
        /// of the HashSet, so fewer than 16 may come back.
        /// </summary>
        public static IEnumerable<Color> GetSeriesColors(this BelreVo.Platform.Application.ICS.General.IChartWrapper chart)
        {
            Contract.Requires(chart != null, "null != chart");

            ISet<Color> colors = new HashSet<Color>();

            const int MaxNumberOfSeriesColors = 16;

            for (int seriesIndex = 0; seriesIndex < MaxNumberOfSeriesColors; ++seriesIndex)
            {
                colors.Add(GetSeriesColor(seriesIndex, chart));
            }

            return colors;
        }

		/// <summary>
		/// Accepts "true" or "false", or an integer where only 1 means true. Other integers give
		/// false but still succeed. outParam is untouched when parsing fails.
		/// </summary>
		public static bool TryParseTemplateBool(string value, ref bool outParam)
		{
			bool result = false;
			if (!bool.TryParse(value, out result))
			{
				int ignore = 0;
				if (!int.TryParse(value, out ignore)) return false;
				result = ignore == 1;
			}

			outParam = result;
			return true;
		}

		public static bool TryCoerceIntFromString(string inputString, out int outVal)
		{
			outVal = NaConvert.Convert<Int32>(inputString);
			// Failure is reported when the conversion yields the NA sentinel, so an input equal to
			// that sentinel also reads as failure.
			return outVal != NA.Val;
		}

		/// <summary>
		/// Splits at the first '=' and trims both sides. "a = b=c" gives ("a", "b=c"). Without a
		/// delimiter the result is an empty key and value. A trailing '=' gives an empty value.
		/// </summary>
		public static KeyValuePair<string, string> GenerateAttributePair(string attr)
		{
			var delimIndex = attr.IndexOf(AttributeDelimiter);
			if (delimIndex < 0 || delimIndex >= attr.Length) return new KeyValuePair<string, string>(string.Empty, string.Empty);

			var key = attr.Substring(0, delimIndex).Trim();
			var val = string.Empty;
			var temp = delimIndex + 1;
			if (temp < attr.Length)
			{
				val = attr.Substring(temp).Trim();
			}

			return new KeyValuePair<string, string>(key, val);
		}

		public static IEnumerable<string> GenerateAttributeList(this IEnumerable<KeyValuePair<string, string>> attrs)
		{
			return attrs.Select(kvp => GenerateAttributeString(kvp.Key, kvp.Value));
		}
		public static IEnumerable<string> GenerateAttributeList(this IDictionary<string, string> attrs)
		{
			return GenerateAttributeList(attrs.AsEnumerable());
		}
		public static string GenerateAttributeString(string attributeKey, string attributeValue)
		{
			return attributeKey + AttributeDelimiter + attributeValue;
		}

		public static string GetFdsChartFrequency(string icsChartFreq)
		{
			string returnVal;
			FrequencyTranslationMap.TryGetValue(icsChartFreq, out returnVal);
			return returnVal ?? string.Empty;
		}

        /// <summary>
        /// Deletes the object with the given name and all its descendants,
        /// but excludes the data objects explicitly passed in.
        /// </summary>
        /// <param name="chart">The chart instance wrapper.</param>
        /// <param name="objectName">The name of the object to remove.</param>
        /// <param name="excludedDataObjectNames">
        /// For the given tree, the names of the data objects to keep along with their descendants.
        /// </param>
        public static void DeleteObjectWithChildExceptForSpecifiedFcData(
            this BelreVo.Platform.Application.ICS.General.IChartWrapper chart, string objectName, IEnumerable<string> excludedDataObjectNames)
        {
            Contract.Requires(chart != null, "chart != null");
            Contract.Requires(objectName != null, "objectName != null");
            Contract.Requires(excludedDataObjectNames != null, "excludedDataObjectNames != null");

            bool isObject = chart.GetAttribute<bool>(objectName, GetFlags.GET_NO_FLAGS, "IsObject");
            if (!isObject)
            {
                return;
            }

            // Only objects reporting IsObject are deleted. A missing descendant list is treated as
            // empty.
            var descendants = new HashSet<string>(chart.GetAttribute<string[]>(objectName, GetFlags.GET_NO_FLAGS, "Decendents") ?? new string[0]);

            var excludeList
                = new List<string>(excludedDataObjectNames);

            // Descendants of each kept data object are excluded too, so whole kept subtrees
            // survive while the root object itself is still deleted.
            foreach (var name in excludedDataObjectNames)
            {
                string[] names = chart.GetAttribute<string[]>(name, GetFlags.GET_NO_FLAGS, "Decendents") ?? new string[0];
                excludeList.AddRange(names);
            }

            descendants.ExceptWith(excludeList);
            foreach (var name in descendants)
            {
                chart.DeleteObject(name, DeleteFlags.DELETE_NO_FLAGS);
            }

            chart.DeleteObject(objectName, DeleteFlags.DELETE_NO_FLAGS);
        }

		public static IDictionary<string, string> GenerateAttributeDictionary(this IEnumerable<string> attributes)
		{
			return GenerateAttributeDictionary(attributes.Select(GenerateAttributePair));
		}
		/// <summary>
		/// Keys compare case-insensitively, and a later duplicate key overwrites an earlier one.
		/// </summary>
		public static IDictionary<string, string> GenerateAttributeDictionary(this IEnumerable<KeyValuePair<string, string>> attributes)
		{
			var dict = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			foreach (var kvp in attributes)
			{
				var key = kvp.Key;
				var val = kvp.Value;

				dict[key] = val;
			}

			return dict;
		}

        
		#region DateTime Normalization

		/// <summary>
		/// Normalize the DateTime values in the collection for use in FDSChart.
		/// This method should be used when adding a vector to Datasource.add_utf8.
		/// </summary>
		/// <param name="dataVector">The vector of values.</param>
		/// <param name="addFlag">The add flag for the vector.</param>
		/// <param name="targetTimeZone">Change date time located in the vector to this timezone prior to normalization</param>
		/// <returns>A collection where DateTime values are converted to Julian Decimal doubles.</returns>
		public static IEnumerable<object> NormalizeDateTimeValues(IEnumerable<object> dataVector, AddFlags addFlag, TimeZoneInfo targetTimeZone)
		{
			Contract.Requires(dataVector != null, "dataVector != null");
			Contract.Requires(targetTimeZone != null, "targetTimeZone != null");
			Contract.Ensures(Contract.Result<IEnumerable<object>>() != null);

			return ManageNormalizationOfDateTimeValues(dataVector, addFlag, targetTimeZone, normalize: true);
		}

		/// <summary>
		/// Deormalize the DateTime values in the collection and translate them into the appropriate 
		/// timezone prior to returning them to the consumer.
		/// This method should be used when consuming FDSChart data.
		/// </summary>
		/// <param name="dataVector">The vector of values.</param>
		/// <param name="addFlag">The add flag for the vector.</param>
		/// <param name="targetTimeZone">Change date time located in the vector to this timezone following denormalization</param>
		/// <returns>A collection where Julian Decimal doubles are converted to DateTime values.</returns>
		public static IEnumerable<object> DenormalizeDateTimeValues(this IEnumerable<object> dataVector, AddFlags addFlag, TimeZoneInfo targetTimeZone)
		{
			Contract.Requires(dataVector != null, "dataVector != null");
			Contract.Requires(targetTimeZone != null, "targetTimeZone != null");
			Contract.Ensures(Contract.Result<IEnumerable<object>>() != null);

			return ManageNormalizationOfDateTimeValues(dataVector, addFlag, targetTimeZone, normalize: false);
		}

		/// <summary>
		/// Iterator method: conversion is deferred until enumeration, and the contract checks above
		/// do too.
		/// </summary>
		private static IEnumerable<object> ManageNormalizationOfDateTimeValues(IEnumerable<object> dataVector, AddFlags addFlag, TimeZoneInfo targetTimeZone, bool normalize)
		{
			Contract.Requires(dataVector != null, "dataVector != null");
			Contract.Requires(targetTimeZone != null, "targetTimeZone != null");

			TimeSpan? baseOffset = null;
			
			foreach (var curValue in dataVector)
			{
				switch (addFlag)
				{
					case AddFlags.ADD_DATETIME_DATA:
						if (normalize)
						{
							// The target zone's offset is taken once, at the current time, and
							// reused for every value. Dates on the other side of a daylight-saving
							// change get the same offset.
							baseOffset = baseOffset ?? targetTimeZone.GetUtcOffset(DateTime.Now);
							yield return NaConvert.Convert<DateTime>(curValue).ToAlvatecChartJulianDecimal(baseOffset.Value);
						}
						else
						{
							yield return NaConvert.Convert<Double>(curValue).FromAlvatecChartJulianDecimal(targetTimeZone);
						}
						break;
					case AddFlags.ADD_TIME_DATA:
						if (normalize)
						{
							yield return NaConvert.Convert<DateTime>(curValue).ToAlvatecChartJulianDecimal();
						}
						else
						{
                            // Time-only values drop any fractional part before conversion, and are
                            // read as UTC.
                            yield return Math.Truncate(NaConvert.Convert<double>(curValue)).FromAlvatecChartJulianDecimal(TimeZoneInfo.Utc);
						}
						break;
					default:
						{
							yield return curValue;
						}
						break;
				}

			}
		}

		#endregion

		/// <summary>
		/// Pack 4 byte color value for use by FDSChart.
		/// </summary>
		public static int ColorToFdsChartAttributeValue(this Color color)
		{
			// Pack the color bytes (A is unused) into an 4-byte integer, 
			// setting the first byte to 0 which means the color is not transparent.
			var color_int = unchecked((color.B << 16) | (color.G << 8) | (color.R));

			// Will always be positive because the first byte is 0
			Contract.Ensures(Contract.Result<Int32>() >= 0);

			// Will not have any higher order bytes set
			Contract.Ensures(Contract.Result<Int32>() <= 0x00FFFFFF);

			// R goes to the low byte and B to the high byte. Pure red (255,0,0) packs to 0x0000FF
			// = 255, and alpha is discarded.
			return color_int;
		}

		/// <summary>
		/// Unpack 4 byte color value received from FDSChart into a Color instance.
		/// </summary>
		/// <remarks>
		/// Color's A value is set to 0xFF, (not transparent) no matter what the color value's
		/// upper byte value is.
		/// </remarks>
		public static Color FdsChartAttributeValueToColor(this int colorAttributeValue)
		{
			// Values must fit in 24 bits. Bit 24 and above would carry a non-opaque flag the chart
			// engine uses.
			Contract.Requires(colorAttributeValue >= 0);
			Contract.Requires(colorAttributeValue <= 0x00FFFFFF);

			// FDSC uses this channel ordering: B, G, R
			var color = Color.FromRgb(Convert.ToByte(colorAttributeValue & 0xFF), 
														      Convert.ToByte((colorAttributeValue & 0xFF00) >> 8), 
														      Convert.ToByte((colorAttributeValue & 0xFF0000) >> 16));

			// Color is not transparent
			Contract.Ensures(Contract.Result<Color>().A == 0xFF);

			return color;
		}		

        public static string GetFDSChartYAxis(ChartWrapper wrapper, string axisObject)
        {
            Contract.Requires(wrapper != null);

            string axis = wrapper.GetAttribute<string>(axisObject, GetFlags.GET_NO_FLAGS, "TitleText");
            // A missing title comes back as an empty string, never null.
            if (axis == null)
                axis = String.Empty;
            return axis;
        }
	}
}

namespace BelreVo.Platform.Application.ICS.Linq
{
    public static class Extensions
    {
        public static IEnumerable<TSource> Except<TSource>(this IEnumerable<TSource> values, TSource val)
        {
            return values.Except(new TSource[]{ val });
        }
        /// <summary>
        /// Not a filter: it reorders so that matching items come first and non-matching items
        /// follow, each group in its original order.
        /// </summary>
        public static IEnumerable<T> Partition<T>(this IEnumerable<T> values, Func<T, bool> predicate)
        {
            var retVal = new List<T>();
            var garbage = new List<T>();

            foreach (var v in values)
            {
                if (predicate(v)) retVal.Add(v);
                else garbage.Add(v);
            }

            retVal.AddRange(garbage);
            return retVal;
        }
		public static int GetEnumerableHashCode<T>(this IEnumerable<T> values)
		{
			// Order-sensitive combination, seeded at 19 with multiplier 31. Null elements
			// contribute 0, and overflow wraps.
			var hash = 19;
			foreach (var val in values)
			{
				unchecked // no need to check if the types rollover - simply let the hash rollover
				{
					hash = (hash * 31) + ((val == null) ? 0 : val.GetHashCode());
				}
			}

			return hash;
		}
    }
}
