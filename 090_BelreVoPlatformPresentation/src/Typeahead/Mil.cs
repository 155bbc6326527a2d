/*
 * Typeahead item holding Equities and Description, set by the constructor, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class Mil : TypeaheadDataSetItem
    {
        public string Equities { get; private set; }
        public string Description { get; private set; }

        public Mil(string equities, string description, string category)
        {
            this.Equities = equities;
            // A null description is stored as an empty string, so Description never reads back as
            // null.
            this.Description = description ?? "";
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                return string.Format("{0}\t{1}", this.Equities, this.Description);
            }
        }
    }
}
