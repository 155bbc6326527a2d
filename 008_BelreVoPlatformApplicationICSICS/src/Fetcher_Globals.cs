using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;

using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core.Registry;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
	/// <summary>
	/// Class for storing Fetcher-centric global state values and methods.
	/// </summary>
	internal class Fetcher_Globals
	{
		public const string LastDateTimeFieldName = "LAST_DATE_TIME_1";
		public const string High1FieldName = "HIGH_1";
		public const string Low1FieldName = "LOW_1";
		public const string Last1FieldName = "LAST_1";
		public const string CumVolFieldName = "CUM_VOL";
		public const string LastTime1FieldName = "LAST_TIME_1";
		public const string LastDate1FieldName = "LAST_DATE_1";
		public const string TimeStampFieldName = "TSTAMP";
		public const string LastDateTimeStampFieldName = "LAST_DATE_TSTAMP";
		public const string PriceCurrencyFieldName = "PRICE_CURRENCY";
		public const string GmtOffsetFieldName = "GMT_OFFSET";
		public const string IsOffHourFieldName = "IS_OFF_HOUR";
		public const string PreviousCloseFieldName = "PREV_CLOSE";

		public static readonly TimeZoneInfo UTC = TimeZoneInfo.Utc;
		/// <summary>
		/// Looks up a Windows time zone id; this throws during type initialisation if the id is not
		/// on the machine.
		/// </summary>
		public static readonly TimeZoneInfo GMT = TimeZoneInfo.FindSystemTimeZoneById("GMT Standard Time");

		public static readonly string RTTimeFormat = "HHmmssfff";
		public static readonly string RTTimeStampFormat = "HHmmss";
		public static readonly string RTDateFormat = "yyyyMMdd";
		/// <summary>
		/// Concatenates the formats, e.g. "yyyyMMdd" + "HHmmss" gives "yyyyMMddHHmmss".
		/// </summary>
		public static readonly string RTdateTimeStampFormat = RTDateFormat +  RTTimeStampFormat;
		public static readonly string RTdateTimeFormat = RTDateFormat + RTTimeFormat;

		// These meta-info values other than those set in registry will never change.
		static private IEnumerable<KeyValuePair<string, FieldMetainfo>> startingFeildMetaInfo = new List<KeyValuePair<string, FieldMetainfo>>()
		{
			new KeyValuePair<string, FieldMetainfo>(LastDateTimeFieldName,
				new FieldMetainfo(
					LastDateTimeFieldName,
					new FieldTimeSalesMetaInfo(neededForRequest: false, neededForResponse: true, invalidForServer: true, failBackToSnapshot: false, resultMapToField: LastDateTimeFieldName),
					new FieldIntradayMetaInfo(neededForRequest: true, needPrevCloseCurrConversion: false, fieldMapToFid: FIDS.LAST_TIME_1)
				)
			),
			new KeyValuePair<string, FieldMetainfo>(LastDateTimeStampFieldName,
				new FieldMetainfo(
					LastDateTimeStampFieldName,
					new FieldTimeSalesMetaInfo(neededForRequest: false, neededForResponse: true, invalidForServer: true, failBackToSnapshot: false, resultMapToField: LastDateTimeStampFieldName),
					new FieldIntradayMetaInfo(neededForRequest: false, needPrevCloseCurrConversion: false, fieldMapToFid: FIDS.TSTAMP)
				)
			),
			new KeyValuePair<string, FieldMetainfo>(LastTime1FieldName,
				new FieldMetainfo(
					LastTime1FieldName,
					new FieldTimeSalesMetaInfo(neededForRequest: true, neededForResponse: false, invalidForServer: false, failBackToSnapshot: false, resultMapToField: LastDateTimeFieldName),
					new FieldIntradayMetaInfo(neededForRequest: false, needPrevCloseCurrConversion: false, fieldMapToFid: FIDS.LAST_TIME_1)
				)
			),
			new KeyValuePair<string, FieldMetainfo>(LastDate1FieldName,
				new FieldMetainfo(
					LastDate1FieldName,
					new FieldTimeSalesMetaInfo(neededForRequest: true, neededForResponse: false, invalidForServer: false, failBackToSnapshot: false, resultMapToField: LastDateTimeFieldName),
					new FieldIntradayMetaInfo(neededForRequest: false, needPrevCloseCurrConversion: false, fieldMapToFid: FIDS.LAST_DATE_1)
				)
			),
			new KeyValuePair<string, FieldMetainfo>(TimeStampFieldName,
				new FieldMetainfo(
					TimeStampFieldName,
					new FieldTimeSalesMetaInfo(neededForRequest: !RegistryAccessor.Instance.UseChartingService, neededForResponse: false, invalidForServer: false, failBackToSnapshot: false, resultMapToField: LastDateTimeStampFieldName),
					new FieldIntradayMetaInfo(neededForRequest: false, needPrevCloseCurrConversion: false, fieldMapToFid: FIDS.TSTAMP)
				)
			),
			new KeyValuePair<string, FieldMetainfo>(Last1FieldName,
				new FieldMetainfo(
					Last1FieldName,
					new FieldTimeSalesMetaInfo(neededForRequest: false, neededForResponse: false, invalidForServer: false, failBackToSnapshot: false, resultMapToField: Last1FieldName),
					new FieldIntradayMetaInfo(neededForRequest: true, needPrevCloseCurrConversion: false, fieldMapToFid: FIDS.LAST_1)
				)
			),
			new KeyValuePair<string, FieldMetainfo>(IsOffHourFieldName,
				new FieldMetainfo(
					IsOffHourFieldName,
					new FieldTimeSalesMetaInfo(neededForRequest: true, neededForResponse: false, invalidForServer: false, failBackToSnapshot: false, resultMapToField: IsOffHourFieldName),
					new FieldIntradayMetaInfo(neededForRequest: false, needPrevCloseCurrConversion: false, fieldMapToFid: 0) //A fake FID
				)
			),
			new KeyValuePair<string, FieldMetainfo>(PreviousCloseFieldName,
				new FieldMetainfo(
					PreviousCloseFieldName,
					new FieldTimeSalesMetaInfo(neededForRequest: false, neededForResponse: false, invalidForServer: true, failBackToSnapshot: true, resultMapToField: PreviousCloseFieldName),
					new FieldIntradayMetaInfo(neededForRequest: false, needPrevCloseCurrConversion: true, fieldMapToFid: FIDS.PREV_CLOSE)
				)
			)
		};

		// This specifies whether a field supports a <START_DATE> or <END_DATE> override applied to
		// a field in order to encode the date of the quote.
		// Some fields require that instead of applying <START_DATE> override, you need to apply two fields.
		// Ex: FD_RT_LAST and FD_RT_LAST_DATE, where FD_RT_LAST_DATE holds the <START_DATE> override for FD_RT_LAST.
		public static ConcurrentDictionary<string, FieldMetainfo> FieldsMetadata = new ConcurrentDictionary<string, FieldMetainfo>(startingFeildMetaInfo);

		/// <summary>
		/// This method tries to fetch the field meta info from the cache.
		/// If the value is not present, it will put it in cache for the next use.
		/// </summary>
		/// <param name="field">The field</param>
		/// <returns>The field meta info</returns>
		public static FieldMetainfo GetFieldMetaInfo(string field)
		{
			FieldMetainfo fieldMetainfo;
			// Two threads can both miss and both build a default. TryAdd keeps the first one, but
			// each caller returns the instance it built.
			if (!FieldsMetadata.TryGetValue(field, out fieldMetainfo))
			{
				fieldMetainfo = FieldMetainfo.GetDefaultFieldMeta(field);
				FieldsMetadata.TryAdd(field, fieldMetainfo);
			}

			return fieldMetainfo;
		}

		/// <summary>
		/// Returns a forex ticker that will fetch the fx-rate from tickerCurr to targetCurr
		/// Return value can have 3 different outcomes:
		///		1) If tickerCurr can't convert to targetCurr, fxRateTicker = "" and false is returned
		///		2) If tickerCurr = targetCurr, fxRateTicker = ""
		///		3) fxRateTicker = xxxyyy-FX1 where xxx = tickerCurr and yyy = targetCurr
		/// </summary>
		public static bool TryGetFxTicker(string tickerCurr, string targetCurr, out string fxRateTicker)
		{
			Contract.Requires(targetCurr != null);
			Contract.Requires(targetCurr != null);

			// Assigned first so that every return path leaves the out value set, including the
			// failure paths.
			fxRateTicker = "";

			if (string.IsNullOrEmpty(targetCurr) || string.IsNullOrEmpty(tickerCurr))
			{
				return false;
			}

			if (targetCurr == NA.Val || tickerCurr == NA.Val)
			{
				return false;
			}

			// A case-insensitive match returns true with an empty ticker, meaning no conversion is
			// needed. For example, "usd" and "USD" give "".
			if (tickerCurr.Equals(targetCurr, StringComparison.InvariantCultureIgnoreCase))
			{
				return true;
			}

			// For example, "usd" and "eur" give "USDEUR-FX1".
			fxRateTicker = (tickerCurr + targetCurr + "-FX1").ToUpper(CultureInfo.InvariantCulture);
			return true;
		}

		/// <summary>
		/// Maps an Fql Field to the correct Fid.
		/// Will Throw if the field CANNOT be found.
		/// </summary>
		public static FIDS GetFidFromField(string field)
		{
			FIDS fid;

			// Fids for the known fields are cached in the metadata.
			FieldMetainfo fieldMetainfo;
			if (FieldsMetadata.TryGetValue(field, out fieldMetainfo))
			{
				// Known fields return their stored id without calling the service. For IS_OFF_HOUR
				// this returns 0.
				fid = fieldMetainfo.IntradayMetaInfo.FieldMapToFid;
			}
			// All other fields will just use the service to fetch the correct fid.
			else if (!FidsInfoServiceWrapper.TryGetFid(field, out fid))
			{
				// The exception message is the field name itself.
				throw new ArgumentException(field);
			}

			return fid;
		}

		/// <param name="dt">Date to be converted</param>
		/// <param name="timezone">TimeSpan representing the timezone of the given date</param>
		/// <returns>Date converted to UTC from the timezone</returns>
		public static DateTime ConvertToUtc(DateTime dt, TimeSpan timezone)
		{
			// GMT difference is subtracted from the date to convert it to UTC
			return DateTime.SpecifyKind(dt.NaAwareSubtract(timezone), DateTimeKind.Utc);
		}


		/// <param name="dt">Date to be converted</param>
		/// <param name="timezone">TimeSpan representing the timezone that you want the date to be in</param>
		/// <returns>Converts the utc date to a date that are of the provided timezone</returns>
		public static DateTime ConvertFromUtc(DateTime dt, TimeSpan timezone)
		{
			// The Kind of dt is kept as it is, not set to Local or Unspecified.
			return dt.NaAwareAdd(timezone);
		}
	}
}
