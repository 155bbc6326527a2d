/*
 * Typeahead item holding Futures and Description values, fixed at construction, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class FuturesRoot : TypeaheadDataSetItem
    {
        public string Futures { get; private set; }
        public string Description { get; private set; }

        public FuturesRoot(string futures, string description, string category)
        {
            this.Futures = futures;
            this.Description = description;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Futures then Description with one tab between, so "F2" and "Corn" give
                // "F2\tCorn".
                return string.Format("{0}\t{1}", this.Futures, this.Description);
            }
        }
    }
}
