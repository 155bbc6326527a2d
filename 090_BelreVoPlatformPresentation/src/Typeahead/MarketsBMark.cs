/*
 * Typeahead item holding a Symbol and a Name, both fixed at construction, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class MarketsBMark : TypeaheadDataSetItem
    {
        public string Symbol { get; private set; }
        public string Name { get; private set; }

        public MarketsBMark(string symbol, string name, string category)
        {
            this.Symbol = symbol;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Symbol, a tab, then Name, so "S1" with "Bench" gives "S1\tBench".
                return string.Format("{0}\t{1}", this.Symbol, this.Name);
            }
        }
    }
}
