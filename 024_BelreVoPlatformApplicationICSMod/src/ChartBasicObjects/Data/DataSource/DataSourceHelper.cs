/*
 * Decides from cached ticker metadata whether a ticker supports real-time FX conversion in
 * end-of-day mode for a given target currency.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    /// <summary>
    /// Helper methods for the data sources of intraday and historical calculations.
    /// </summary>
    public class DataSourceHelper
    {
        public static bool TickerDoesSupportsRtFxConversionsForEndOfDayMode(string ticker, string targetCurrency, TickerMetadataCache tickerCache)
        {
            Contract.Requires(ticker !=  null);
            Contract.Requires(targetCurrency != null);

            TickerMetadata metadata = tickerCache.GetMetadata(ticker);
            // Any conversion type other than DoesNotSupportConversion returns true, whatever the
            // target currency.
            if (metadata.SupportsRtFxConversion != FxConversionType.DoesNotSupportConversion)
            {
                return true;
            }

            // This check runs only when the metadata reports no conversion support.
            if (targetCurrency == CurrencyTools.CurrNameLocal || String.IsNullOrEmpty(targetCurrency))
            {
                // correct target currency will be selected by WebService
                return false;
            }

            // Otherwise true only when the ticker's real-time exchange currency ISO code equals
            // the target exactly; the comparison is case-sensitive.
            return metadata.RtExchangeCurrencyIsoCode == targetCurrency;
        }
    }
}
