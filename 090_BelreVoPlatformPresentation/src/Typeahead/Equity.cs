/*
 * Typeahead item for an equity. Unlike most sibling items, its six properties have public setters,
 * so callers can change them after construction.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class Equity : TypeaheadDataSetItem
    {
        public string CompUID { get; set; }
        public string EquityType { get; set; }
        public string MarketCap { get; set; }
        public string Name { get; set; }
        public string Region { get; set; }
        public string Ticker { get; set; }

        public Equity(string compUID, string equityType, string marketCap, string name, string region, string ticker, string category)
        {
            this.CompUID = compUID;
            this.EquityType = equityType;
            this.MarketCap = marketCap;
            this.Name = name;
            this.Region = region;
            this.Ticker = ticker;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Uses Ticker then Name even though the constructor takes them in another order;
                // CompUID, type, market cap and region are left out, as in "T1\tAcme".
                return string.Format("{0}\t{1}", this.Ticker, this.Name);
            }
        }
    }
}
