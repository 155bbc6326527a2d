/*
 * Typeahead item storing ExchTradeFunds, Description and Name, all fixed by the constructor, plus
 * the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class MqEtf : TypeaheadDataSetItem
    {
        public string ExchTradeFunds { get; private set; }
        public string Description { get; private set; }
        public string Name { get; private set; }
        public MqEtf(string exchTradeFunds, string description, string name, string category)
        {
            this.ExchTradeFunds = exchTradeFunds;
            this.Description = description;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Joins ExchTradeFunds and Description with a tab; Name is kept but not shown, so
                // "E1" and "Tech" give "E1\tTech".
                return string.Format("{0}\t{1}", this.ExchTradeFunds, this.Description);
            }
        }
    }
}
