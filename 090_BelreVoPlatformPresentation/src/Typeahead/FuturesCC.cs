/*
 * Typeahead item storing Futures, Description and Name, each assigned only by the constructor,
 * plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class FuturesCC : TypeaheadDataSetItem
    {
        public string Futures { get; private set; }
        public string Description { get; private set; }
        public string Name { get; private set; }

        public FuturesCC(string futures, string description, string name, string category)
        {
            this.Futures = futures;
            this.Description = description;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Uses Futures and Description, tab-separated; Name is kept but not part of this
                // text, as in "F1\tCrude".
                return string.Format("{0}\t{1}", this.Futures, this.Description);
            }
        }
    }
}
