/*
 * Keeps one FxRateConverter per intraday request that needs currency conversion, and applies it to
 * that request's real-time and time-sales results. ShouldInjectFxRatesRequests decides whether
 * conversion applies. InjectFxRatesRequests then creates the converter and adds its FX rate
 * requests to an execution group, and ExtractFxRateResponses later hands the group's responses to
 * the registered converters. The two Convert methods rebuild a result, converting only price-typed
 * fields, and RemoveRequest or Dispose end converters. The request-to-converter map is guarded by
 * _allFxRequestsLock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.FxRateConversion {
	internal sealed class IntradayFxRateConvertersManager : IDisposable {
		private readonly FieldTypeCache _fieldTypes;
		private readonly IRTDataFetcher _realTimeFetcher;
		private readonly ITimeSalesFetcher _timeSalesFetcher;
		private readonly TickerMetadataFetcher _tickerMetadataFetcher;

		private readonly object _allFxRequestsLock;
		/// <summary>
		/// Filled in InjectFxRatesRequests; entries leave through RemoveRequest or are all cleared
		/// by Dispose.
		/// </summary>
		private readonly Dictionary<IntradayRequest, FxRateConverter> _allFxRequests;

		private bool _disposed;

		public IntradayFxRateConvertersManager(FieldTypeCache fidTypeCache, TickerMetadataFetcher tickerMetadataFetcher, IRTDataFetcher rtFetcher, ITimeSalesFetcher tsFetcher) {
			Contract.Requires(fidTypeCache != null);
			Contract.Requires(tickerMetadataFetcher != null);
			Contract.Requires(rtFetcher != null);
			Contract.Requires(tsFetcher != null);

			_fieldTypes = fidTypeCache;
			_realTimeFetcher = rtFetcher;
			_timeSalesFetcher = tsFetcher;

			_allFxRequestsLock = new object();
			_allFxRequests = new Dictionary<IntradayRequest, FxRateConverter>();
			_tickerMetadataFetcher = tickerMetadataFetcher;
		}

		public RTResult ConvertFxRateForRealTimeResult(IntradayRequest intradayRequest, RTResult originalResult) {
			Contract.Requires(intradayRequest != null);
			Contract.Requires(originalResult != null);
			// Error results are returned as the same object, without conversion.
			if (originalResult.Error) {
				return originalResult;
			}

			// The new result is marked not in error and copies the snapshot flag from the
			// original.
			var result = new RTResult(new Dictionary<FIDS, IEnumerable<ResultData>>(), false, originalResult.ContainsSnapshotMessageResults);

			PopulateWithConvertedResult(intradayRequest, (x, y) => result.SetResult(x.RealTimeField, y), x => originalResult.GetResultsOf(x.RealTimeField), x => x.RealTimeField);
			return result;
		}

		public IntradayResponse ConvertFxRateForTimeSalesResult(IntradayRequest ir, IntradayResponse irs) {
			Contract.Requires(ir != null);
			Contract.Requires(irs != null);

			var ires = new IntradayResponse();
			PopulateWithConvertedResult(ir, (x, y) => ires.SetResponse(x.TimeSalesField, y), field => irs.GetResult(field.TimeSalesField), field => field.TimeSalesField);
			return ires;
		}

		public bool ShouldInjectFxRatesRequests(RequestExecutionContext rctx) {
			Contract.Requires(rctx != null);

			var request = rctx.Request;

			// Conversion is needed only if at least one requested field has the real-time price
			// type.
			var needConvertion = request.Fields.Any(FieldDataNeedToBeConverted);
			var allowCurrencyConversion = request.AllowCurrencyConversion;

			// A null target currency or one equal to the exchange currency ignoring case gives
			// false; target "usd" with exchange "USD" needs no conversion.
			return needConvertion && allowCurrencyConversion && request.TargetCurrency != null && !request.TargetCurrency.Equals(rctx.TickerMetadata.ExchangeCurrencyIsoCode, StringComparison.OrdinalIgnoreCase);
		}

		public bool InjectFxRatesRequests(RequestExecutionContext rctx, InternalExecutionGroup ieg) {
			Contract.Requires(rctx != null);
			Contract.Requires(ieg != null);

			var request = rctx.Request;

			lock (_allFxRequestsLock) {
				// An already registered request returns true without creating a second converter.
				if (_allFxRequests.ContainsKey(request)) return true;
			}

			string fxTicker;
			// If no FX ticker can be found, false is returned. A found but empty ticker returns
			// true with no converter, so results later pass through unconverted.
			if (!Fetcher_Globals.TryGetFxTicker(rctx.TickerMetadata.ExchangeCurrencyIsoCode, request.TargetCurrency, out fxTicker)) return false;

			if (!string.IsNullOrEmpty(fxTicker)) {
				// The converter uses the FX ticker's own exchange time zone, looked up from its
				// metadata.
				var timeZone = _tickerMetadataFetcher.GetMetadata(SingletonEnumerable.Create(fxTicker))[fxTicker].ExchangeTimeZone;

				var fxRateConverter = new FxRateConverter(_realTimeFetcher, _timeSalesFetcher, request, fxTicker, timeZone);
				fxRateConverter.InjectFxRateRequests(ieg);

				// Registered only after its requests are injected, so lookups never see a
				// converter that has not injected them.
				lock (_allFxRequestsLock) {
					_allFxRequests[request] = fxRateConverter;
				}
			}

			return true;
		}

		public void ExtractFxRateResponses(IntradayGroup intradayGroup, InternalExecutionGroup ieg) {
			Contract.Requires(intradayGroup != null);
			Contract.Requires(ieg != null);

			// The lock is held while each converter extracts, and only requests in this group that
			// have a converter take part.
			lock (_allFxRequestsLock) {
				foreach (var pair in intradayGroup.Requests) {
					var request = pair.Key;
					FxRateConverter converter;
					if (_allFxRequests.TryGetValue(request, out converter)) {
						converter.ExtractFxRateResponsesAndAddRealTimeSubscription(ieg);
					}
				}
			}
		}

		public void RemoveRequest(IntradayRequest request) {
			Contract.Requires(request != null);

			lock (_allFxRequestsLock) {
				FxRateConverter fxRateConvertor;
				if (_allFxRequests.TryGetValue(request, out fxRateConvertor)) {
					// Real-time subscriptions are cancelled before the entry is dropped.
					fxRateConvertor.CancelRealTimeSubscriptions();
					_allFxRequests.Remove(request);
				}
			}
		}

		/// <summary>
		/// Copies every requested field into the new result. Fields go through unchanged when no
		/// converter is found or the field is not price-typed; otherwise each value is paired with
		/// its date-time and converted. The date-time column is replaced from the first converted
		/// field that has a usable date. The latest such date is then passed to
		/// RemoveUnnecessaryFxRates.
		/// </summary>
		private void PopulateWithConvertedResult(
			IntradayRequest intradayRequest,
			Action<IntradayFieldInfo, IEnumerable<ResultData>> setConvertedData,
			Func<IntradayFieldInfo, IEnumerable<ResultData>> getOriginalData,
			Func<IntradayFieldInfo, string> getFieldString) {

			Contract.Requires(intradayRequest != null);
			Contract.Requires(setConvertedData != null);
			Contract.Requires(getOriginalData != null);
			Contract.Requires(getFieldString != null);

			FxRateConverter converter;
			bool foundConvertor;
			lock (_allFxRequestsLock) {
				// Only the lookup holds the lock; the converter is used after the lock is
				// released.
				foundConvertor = _allFxRequests.TryGetValue(intradayRequest, out converter);
			}

			// Read once from the original data, so every converted field pairs against the same
			// unconverted date-times.
			var dateTimeData = getOriginalData(IntradayFieldInfo.IntradayDateTimeFieldInfo);

			// NA.Val marks that no latest date has been found yet.
			var latestDate = (DateTime)NA.Val;
			foreach (var field in intradayRequest.Fields) {
				if (!foundConvertor || !FieldDataNeedToBeConverted(field)) {
					setConvertedData(field, getOriginalData(field));
					continue;
				}

				var fieldData = getOriginalData(field);
				var pairs = IntradayFetcherHelper.GenerateDataPairList(dateTimeData, fieldData);

				var convertedFieldAndDateTimeData = converter.ConvertCurrency(getFieldString(field), pairs);

				setConvertedData(field, convertedFieldAndDateTimeData.Select(x => x.FieldData));

				// Once a latest date is set, later fields no longer rewrite the date-time column.
				// If the first converted field has only NA dates, the next converted field
				// rewrites the column again.
				if (latestDate != NA.Val) continue;

				setConvertedData(IntradayFieldInfo.IntradayDateTimeFieldInfo, convertedFieldAndDateTimeData.Select(x => x.DateTime));
				// Takes the last converted entry whose date-time is not NA.
				var pair = convertedFieldAndDateTimeData.LastOrDefault(x => x.DateTime.Value != NA.Val);
				if (pair != null) latestDate = pair.DateTime.Value;
			}

			// Skipped when no converted entry had a real date.
			if (foundConvertor && latestDate != NA.Val) {
				converter.RemoveUnnecessaryFxRates(latestDate);
			}
		}

		private bool FieldDataNeedToBeConverted(IntradayFieldInfo field) {
			Contract.Requires(field != null);

			return _fieldTypes.GetFieldType(field) == FieldType.RT_PriceType;
		}

		public void Dispose() {
			// A second Dispose returns at once.
			if (_disposed) return;

			lock (_allFxRequestsLock) {
				foreach (var pair in this._allFxRequests)
				{
					var fxRateConverter = pair.Value;
					// Each converter is disposed under the lock, and the map is then cleared so no
					// converter stays reachable.
					fxRateConverter.Dispose();
				}
				this._allFxRequests.Clear();
			}
			_disposed = true;
		}
	}
}
