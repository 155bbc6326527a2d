/*
 * Bridges portfolio lists between script-facing dictionaries and the browser application's active
 * portfolios. SetPortfolios raises PortfoliosUpdated, and the instance's own subscriber writes the
 * converted list back to the application unless it came from a broadcast.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.ApplicationInterface;
namespace BelreVo.Platform.Browser
{
	public class CurrentPortfolioDelegateImpl : CurrentPortfolioDelegate
	{
		private readonly BrowserApplicationInterface browserApplication;
		/// <summary>
		/// Starts with an empty handler so that raising the event never hits null.
		/// </summary>
		public event Action<IEnumerable<Dictionary<string, object>>, PortfolioSource> PortfoliosUpdated = delegate
		{
		};
		public CurrentPortfolioDelegateImpl(BrowserApplicationInterface browserApplication)
		{
			this.browserApplication = browserApplication;
			PortfoliosUpdated += OnPortfolioUpdated;
		}
		public List<Dictionary<string, object>> GetPortfolios()
		{
			return PortfolioConversions.PortfolioPropertiesToDictionary(browserApplication.ActivePortfolios ?? new List<PortfolioProperties>());
		}
		public void SetPortfolios(IEnumerable<Dictionary<string, object>> portfoliosAsMaps, PortfolioSource source)
		{
			PortfoliosUpdated(portfoliosAsMaps, source);
		}
		private void OnPortfolioUpdated(IEnumerable<Dictionary<string, object>> newPortfolios, PortfolioSource source)
		{
			if (source == PortfolioSource.BROADCAST)
			{
				return;
			}
			// Reuses the sequence if it is already a list; otherwise it enumerates it once.
			IList<Dictionary<string, object>> portfoliosAsMaps = (newPortfolios as IList<Dictionary<string, object>>) ?? newPortfolios.ToList();
			browserApplication.ActivePortfolios = PortfolioConversions.DictionaryToPortfolioProperties(portfoliosAsMaps);
		}
		public string GetPortfolioBroadcastMode()
		{
			// The application must also be a ComponentApplication, or this cast throws.
			return ((ComponentApplication)browserApplication).PortfolioBroadcastMode.ToString();
		}
	}
}
