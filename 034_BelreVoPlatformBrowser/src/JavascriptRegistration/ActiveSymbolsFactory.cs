/*
 * Builds ActiveSymbols from a ticker list and returns null when there is no list. When multiple
 * ids are unsupported it keeps only the first ticker. It also offers a default with an empty list,
 * an empty locale and no source.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
	public class ActiveSymbolsFactory
	{
		public static ActiveSymbols Create(List<string> tickers, SymbolSource source, string locale, bool supportMultipleIds)
		{
			if (tickers == null)
			{
				return null;
			}
			if (!supportMultipleIds && tickers.Count > 1)
			{
				// Trims the caller's own list in place: with three tickers and multiple ids off,
				// that list keeps only its first entry.
				tickers.RemoveRange(1, tickers.Count - 1);
			}

			return new ActiveSymbols(tickers, locale, source);
		}

		public static ActiveSymbols CreateDefault()
		{
			return new ActiveSymbols(new List<string>(), "", null);
		}
	}
}
