/*
 * Portfolio delegate with no backing application: it reports no portfolios and a null broadcast
 * mode. SetPortfolios only raises PortfoliosUpdated, whose initial empty handler keeps the call
 * from failing when nobody subscribes.
 */
using System;
using System.Collections.Generic;
namespace BelreVo.Platform.Browser
{
	public class NullCurrentPortfolioDelegate : CurrentPortfolioDelegate
	{
		public event Action<IEnumerable<Dictionary<string, object>>, PortfolioSource> PortfoliosUpdated = delegate
		{
		};
		public List<Dictionary<string, object>> GetPortfolios()
		{
			return new List<Dictionary<string, object>>();
		}
		public void SetPortfolios(IEnumerable<Dictionary<string, object>> portfoliosAsMaps, PortfolioSource source)
		{
			PortfoliosUpdated(portfoliosAsMaps, source);
		}
		public string GetPortfolioBroadcastMode()
		{
			return null;
		}
	}
}
