/*
 * Typeahead item holding Ticker and Name, set once by the constructor, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class Forex : TypeaheadDataSetItem
    {
        public string Ticker { get; private set; }
        public string Name { get; private set; }

        public Forex(string ticker, string name, string category)
        {
            this.Ticker = ticker;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Unlike most siblings, this returns Name alone, with no tab and no Ticker.
                return this.Name;
            }
        }
    }
}
