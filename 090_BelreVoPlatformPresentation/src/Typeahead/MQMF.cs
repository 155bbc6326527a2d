/*
 * Typeahead item holding MutualFunds, Description and Name, assigned only by the constructor, plus
 * the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class MqMf : TypeaheadDataSetItem
    {
        public string MutualFunds { get; private set; }
        public string Description { get; private set; }
        public string Name { get; private set; }

        public MqMf(string mutualFunds, string description, string name, string category)
        {
            this.MutualFunds = mutualFunds;
            this.Description = description;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // MutualFunds then Description, tab-separated; Name is omitted from this text, as
                // in "M2\tIncome".
                return string.Format("{0}\t{1}", this.MutualFunds, this.Description);
            }
        }
    }
}
