/*
 * Typeahead item storing Forex and Description, fixed at construction, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class MqForex : TypeaheadDataSetItem
    {
        public string Forex { get; private set; }
        public string Description { get; private set; }

        public MqForex(string forex, string description, string category)
        {
            this.Forex = forex;
            this.Description = description;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Forex then Description with a tab between, as in "X1\tEuro".
                return string.Format("{0}\t{1}", this.Forex, this.Description);
            }
        }
    }
}
