/*
 * Computes running high and low prices, and the dates they were set, by comparing the current
 * realtime price with a stored historical extreme. Every public method builds two Extremum pairs,
 * each joining the price used for comparison with the value to return (the price itself, or a
 * date). It hands both pairs to DetermineExtremum together with a comparison rule. Realtime data
 * that is missing falls back to the historical value, while other errors come back as error
 * TopicValues.
 */
namespace RtdServer
{
	public static class ExtremumHelper
	{
		public static TopicValue<double> High(TopicValue<double> currentPrice, TopicValue<double> historicalHigh)
		{
			// A historical extreme that is present but exactly 0 throws instead of being compared;
			// a missing one is allowed and handled in DetermineExtremum.
			if (historicalHigh.HasData && historicalHigh.TypedData == 0.0)
				throw new System.Exception("Historical high price is 0 in high calculation");

			return DetermineExtremum(
				new Extremum<double>(currentPrice, currentPrice), 
				new Extremum<double>(historicalHigh, historicalHigh), 
				CurrentPriceIsHigh);
		}

		public static TopicValue<double> Low(TopicValue<double> currentPrice, TopicValue<double> historicalLow)
		{
			if (historicalLow.HasData && historicalLow.TypedData == 0.0)
				throw new System.Exception("Historical low price is 0 in low calculation");

			return DetermineExtremum(
				new Extremum<double>(currentPrice, currentPrice),
				new Extremum<double>(historicalLow, historicalLow),
				CurrentPriceIsLow);
		}

		/// <summary>
		/// The date variants return a date number instead of a price: today's date from
		/// RtDateHelper.Date when the current price sets the extreme, otherwise the stored date.
		/// </summary>
		public static TopicValue<int> HighDate(TopicValue<double> currentPrice, System.DateTimeOffset currentDate, TopicValue<double> highPrice, TopicValue<int> highDate)
		{
			return ExtremumDate(currentPrice, RtDateHelper.Date(currentDate), highPrice, highDate, CurrentPriceIsHigh);
		}

		/// <summary>
		/// Same as HighDate, except today's date is the whole-day OLE Automation number from
		/// DateJulian.
		/// </summary>
		public static TopicValue<int> HighDateJulian(TopicValue<double> currentPrice, System.DateTimeOffset currentDate, TopicValue<double> highPrice, TopicValue<int> highDate)
		{
			return ExtremumDate(currentPrice, RtDateHelper.DateJulian(currentDate), highPrice, highDate, CurrentPriceIsHigh);
		}

		public static TopicValue<int> LowDate(TopicValue<double> currentPrice, System.DateTimeOffset currentDate, TopicValue<double> lowPrice, TopicValue<int> lowDate)
		{
			return ExtremumDate(currentPrice, RtDateHelper.Date(currentDate), lowPrice, lowDate, CurrentPriceIsLow);
		}

		public static TopicValue<int> LowDateJulian(TopicValue<double> currentPrice, System.DateTimeOffset currentDate, TopicValue<double> lowPrice, TopicValue<int> lowDate)
		{
			return ExtremumDate(currentPrice, RtDateHelper.DateJulian(currentDate), lowPrice, lowDate, CurrentPriceIsLow);
		}

		/// <summary>
		/// Order matters. A usable current price with no historical price yields the historical
		/// error. A current price missing for realtime reasons (RealtimeDataMissing) yields the
		/// historical value unchanged. Any other current error is returned as is.
		/// </summary>
		private static TopicValue<T> DetermineExtremum<T>(Extremum<T> currentValue, Extremum<T> historicalValue, System.Func<double, double, bool> isCurrentPriceExtremum)
		{
			if (currentValue.Price.HasData)
			{
				if (!historicalValue.Price.HasData)
					return new TopicValue<T>(historicalValue.Price.Error);
				if (isCurrentPriceExtremum(currentValue.Price.TypedData, historicalValue.Price.TypedData))
					return currentValue.Value;
				return historicalValue.Value;
			}
			else if (currentValue.Price.RealtimeDataMissing())
			{
				return historicalValue.Value;
			}
			return new TopicValue<T>(currentValue.Price.Error);
		}

		/// <summary>
		/// Ties count as a new high: current 10.5 against historical 10.5 returns the current side,
		/// so a date variant reports today's date.
		/// </summary>
		private static bool CurrentPriceIsHigh(double currentPrice, double historicalPrice)
		{
			return currentPrice >= historicalPrice;
		}

		/// <summary>
		/// A current price of 0 or below never becomes the low, so current 0 against historical 8.2
		/// keeps 8.2; ties favor the current side, as with highs.
		/// </summary>
		private static bool CurrentPriceIsLow(double currentPrice, double historicalPrice)
		{
			return currentPrice > 0.0 && currentPrice <= historicalPrice;
		}

		private static TopicValue<int> ExtremumDate(TopicValue<double> currentPrice, int currentDate, TopicValue<double> historicalPrice, TopicValue<int> historicalDate, System.Func<double, double, bool> isCurrentPriceExtremum)
		{
			return DetermineExtremum(
				new Extremum<int>(currentPrice, new TopicValue<int>(currentDate)),
				new Extremum<int>(historicalPrice, historicalDate),
				isCurrentPriceExtremum);
		}

		/// <summary>
		/// Pairs the price used for comparison with the value DetermineExtremum returns when that
		/// side wins.
		/// </summary>
		private class Extremum<T>
		{
			public Extremum(TopicValue<double> price, TopicValue<T> value)
			{
				Price = price;
				Value = value;
			}

			public TopicValue<double> Price { get; private set; }
			public TopicValue<T> Value { get; private set; }
		}
	}
}
