/*
 * Helpers for realtime topic values: translating trade condition codes and the short sale flag,
 * classifying missing realtime data, and deciding whether a price must be converted to another
 * currency. Both currency checks resolve a target currency and share
 * PriceNeedsCurrencyAdjustmentImpl, returning the decision together with that currency.
 */
using System.Collections.Generic;

namespace RtdServer
{
	public static class RtHelper
	{
		public static string TradeCondition(string data)
		{
			var result = new List<string>();
			// Splits on single spaces and keeps only codes found in the map, in input order. With
			// two codes where only the first is mapped, the result is just its text; with no
			// mapped code it is an empty string.
			foreach (string code in data.Split(' '))
			{
				if (Constants.TradeConditionMap.Value.TryGetValue(code, out object val))
					result.Add((string)val);
			}
			return string.Join(",", result);
		}

		public static string ShortSaleIndicator(string data)
		{
			// Only the exact string "1" maps to "R"; anything else gives an empty string.
			return data == "1" ? "R" : string.Empty;
		}

		public static bool RealtimeDataMissing(this ITopicValue value)
		{
			// These three error kinds mark the realtime value as unavailable, which ExtremumHelper
			// treats as a cue to fall back to historical values.
			return !value.HasData && (value.Error == TopicErrorType.RealtimeMissing || value.Error == TopicErrorType.NotEntitled || value.Error == TopicErrorType.RealTimeFieldMissing);
		}

		public static CurrencyAdjustment PriceNeedsCurrencyAdjustment(int? securityType, string priceCurrency, string currencyParam)
		{
			// An empty or LOCAL currency parameter means no conversion, and the adjustment then
			// carries a null currency.
			if (string.IsNullOrEmpty(currencyParam) || currencyParam == "LOCAL")
				return new CurrencyAdjustment(CurrencyAdjustment.State.No, null);
			else
				return new CurrencyAdjustment(PriceNeedsCurrencyAdjustmentImpl(securityType, priceCurrency, currencyParam), currencyParam);
		}

		public static CurrencyAdjustment PriceNeedsCurrencyAdjustment(this DataFeed.RtBasicPriceTopic price, string currencyParam)
		{
			return PriceNeedsCurrencyAdjustment(price.SecurityType, price.PriceCurrency, currencyParam);
		}

		public static CurrencyAdjustment LocalPriceNeedsCurrencyAdjustment(int? securityType, string priceCurrency, string feedCurrency, string currencyParam)
		{
			// Unlike PriceNeedsCurrencyAdjustment, an empty or LOCAL parameter falls back to the
			// feed currency as target, so a GBP price on a GBP feed gives No with GBP.
			if (!string.IsNullOrEmpty(currencyParam) && currencyParam != "LOCAL")
				return new CurrencyAdjustment(PriceNeedsCurrencyAdjustmentImpl(securityType, priceCurrency, currencyParam), currencyParam);
			else
				return new CurrencyAdjustment(PriceNeedsCurrencyAdjustmentImpl(securityType, priceCurrency, feedCurrency), feedCurrency);
		}

		public static CurrencyAdjustment LocalPriceNeedsCurrencyAdjustment(this DataFeed.RtBasicPriceTopic price, string currencyParam)
		{
			return LocalPriceNeedsCurrencyAdjustment(price.SecurityType, price.PriceCurrency, price.FeedCurrency, currencyParam);
		}

		/// <summary>
		/// Checks run in order: missing security type, security types exempt from conversion (No
		/// even if currencies are missing), missing currencies, then equality. A USD price with an
		/// EUR target and a non-exempt type gives Yes.
		/// </summary>
		private static CurrencyAdjustment.State PriceNeedsCurrencyAdjustmentImpl(int? securityType, string currentCurrency, string desiredCurrency)
		{
			if (securityType == null)
				return CurrencyAdjustment.State.ErrorSecurityTypeMissing;
			else if (Constants.NoCurrencyConversionSet.Contains(securityType.Value))
				return CurrencyAdjustment.State.No;
			else if (string.IsNullOrEmpty(currentCurrency) || string.IsNullOrEmpty(desiredCurrency))
				return CurrencyAdjustment.State.ErrorCurrencyMissing;
			else if (currentCurrency == desiredCurrency)
				return CurrencyAdjustment.State.No;
			else
				return CurrencyAdjustment.State.Yes;
		}

		public class CurrencyAdjustment
		{
			public enum State
			{
				[System.ComponentModel.Description("Topic's price needs to be converted into the user's desired currency")]
				Yes,

				[System.ComponentModel.Description("Topic's price is already in the desired currency")]
				No,

				[System.ComponentModel.Description("Unable to determine currency conversion because security type is missing")]
				ErrorSecurityTypeMissing,

				[System.ComponentModel.Description("Unable to determine currency conversion because price or feed currency is missing")]
				ErrorCurrencyMissing,
			}

			public CurrencyAdjustment(State adjustmentNeeded, string currency)
			{
				AdjustmentNeeded = adjustmentNeeded;
				CurrencyDesired = currency;
			}

			public State AdjustmentNeeded { get; private set; }

			public string CurrencyDesired { get; private set; }
		}
	}
}
