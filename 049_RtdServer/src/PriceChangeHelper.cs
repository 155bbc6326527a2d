/*
 * Computes absolute and percent price change between a current and an older price, passing missing
 * values through unchanged and rejecting a zero old price.
 */
using System;

namespace RtdServer
{
	public static class PriceChangeHelper
	{
		public static TopicValue<double> PercentChange(TopicValue<double> currentPrice, TopicValue<double> oldPrice)
		{
			return ChangeImpl(currentPrice, oldPrice, (cur, old) => 100 * (cur / old - 1));
		}

		public static TopicValue<double> Change(TopicValue<double> currentPrice, TopicValue<double> oldPrice)
		{
			return ChangeImpl(currentPrice, oldPrice, (cur, old) => cur - old);
		}

		private static TopicValue<double> ChangeImpl(TopicValue<double> currentPrice, TopicValue<double> oldPrice, Func<double, double, double> calculateChange)
		{
			if (!currentPrice.HasData)
				return currentPrice;
			else if (!oldPrice.HasData)
				return oldPrice;

			if (oldPrice.TypedData == 0.0)
				throw new Exception("Old price is 0 in percent change calculation");

			// A current price of 0 yields 0 rather than a change. Otherwise current 105 and old
			// 100 give Change 5 and PercentChange 100*(105/100-1), about 5.
			return new TopicValue<double>(currentPrice.TypedData == 0.0 ? 0.0 : calculateChange(currentPrice.TypedData, oldPrice.TypedData));
		}
	}
}
