/*
 * Turns a typeahead data item into the identifier string for its kind by looking up a selector
 * keyed on the item's exact runtime type. Each selector casts the item back to that type and reads
 * one property, or for Equity joins two. The table is static and built once, so every formatter
 * instance shares it.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    using System;
    using System.Collections.Generic;

    public sealed class IDWidgetDataSetItemFormatter : IDataSetItemFormatter
    {
        /// <summary>
        /// Lookup uses the exact type, so neither a subclass of a listed type nor an unlisted type
        /// such as BlankItem has an entry.
        /// </summary>
        private static Dictionary<Type, Func<TypeaheadDataSetItem, string>> _lookup = new Dictionary<Type, Func<TypeaheadDataSetItem, string>>()
        {
            { typeof(Commodities), (item) => { return ((Commodities)item).TickReg; } },
            { typeof(PE), (item) => { return ((PE)item).Feid; } },
            { typeof(People), (item) => { return ((People)item).PersonUID; } },
            { typeof(Privco), (item) => { return ((Privco)item).Feid; } },
            { typeof(FixedIncome), (item) => { return ((FixedIncome)item).DefaultID; } },
            { typeof(YieldsDataSet), (item) => { return ((YieldsDataSet)item).Yields; } },
            { typeof(MqForex), (item) => { return ((MqForex)item).Forex; } },
            { typeof(FuturesCC), (item) => { return ((FuturesCC)item).Futures; } },
            { typeof(CountriesDataSet), (item) => { return ((CountriesDataSet)item).Countries; } },
            { typeof(MqEtf), (item) => { return ((MqEtf)item).ExchTradeFunds; } },
            { typeof(MqMf), (item) => { return ((MqMf)item).MutualFunds; } },
            { typeof(MqIdx), (item) => { return ((MqIdx)item).Indices; } },
            { typeof(Mil), (item) => { return ((Mil)item).Equities; } },
            { typeof(UnknownTypeaheadItem), (item) => { return ((UnknownTypeaheadItem)item).ItemDescription; } },
            { typeof(Equity), (item) => { return ((Equity)item).Ticker + "-" + ((Equity)item).Region; } },
            { typeof(Forex), (item) => { return ((Forex)item).Ticker; } },
            { typeof(IDX), (item) => { return ((IDX)item).Id; } },
            { typeof(MF), (item) => { return ((MF)item).Tickreg; } },
            { typeof(ETF), (item) => { return ((ETF)item).Tickreg; } },
            { typeof(OwnershipHoldersDataSet), (item) => { return ((OwnershipHoldersDataSet)item).OwnershipHolders; } },
            { typeof(YieldCurves), (item) => { return ((YieldCurves)item).Ticker; } },
            { typeof(TulletRates), (item) => { return ((TulletRates)item).Id; } },
            { typeof(SLEcon), (item) => { return ((SLEcon)item).Mnemonic; } },
            { typeof(MFCACCESS), (item) => { return ((MFCACCESS)item).CaMutualFunds; } }
        };

        public string Format(TypeaheadDataSetItem item)
        {
            // An unlisted type makes the indexer throw KeyNotFoundException, and a null item
            // throws on GetType. For an Equity with Ticker T and Region R, the result is "T-R".
            return _lookup[item.GetType()](item);
        }
    }
}
