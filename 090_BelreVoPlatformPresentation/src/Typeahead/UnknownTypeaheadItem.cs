/*
 * Fallback typeahead item holding only a description, which serves as both its ToString text and
 * its StringRepresentation; it sets no Category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class UnknownTypeaheadItem : TypeaheadDataSetItem
    {
        public UnknownTypeaheadItem(string itemDescription)
        {
            this.ItemDescription = itemDescription;
        }

        public string ItemDescription
        {
            get; private set;
        }

        public override string ToString()
        {
            return this.ItemDescription;
        }

        public override string StringRepresentation
        {
            get { return ItemDescription; }
        }
    }
}
