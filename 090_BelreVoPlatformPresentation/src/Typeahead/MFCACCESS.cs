/*
 * Typeahead item storing its first constructor argument as CaMutualFunds and its second as Name,
 * plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class MFCACCESS : TypeaheadDataSetItem
    {
        public string CaMutualFunds { get; private set; }
        public string Name { get; private set; }

        public MFCACCESS(string ticker, string name, string category)
        {
            this.CaMutualFunds = ticker;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // CaMutualFunds, a tab, then Name, as in "M1\tGrowth".
                return string.Format("{0}\t{1}", this.CaMutualFunds, this.Name);
            }
        }
    }
}
