/*
 * Returns a delegate that does nothing when there is no application, and otherwise one backed by
 * that application's active portfolios.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.Platform.ApplicationInterface;
namespace BelreVo.Platform.Browser
{
	public static class CurrentPortfolioDelegateFactory
	{
		public static CurrentPortfolioDelegate Create(BrowserApplicationInterface browserApplication)
		{
			if (browserApplication == null)
			{
				return new NullCurrentPortfolioDelegate();
			}
			return new CurrentPortfolioDelegateImpl(browserApplication);
		}
	}
}
