/*
 * Typeahead item holding Tickreg and Name, assigned once by the constructor, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class ETF : TypeaheadDataSetItem
    {
        public string Tickreg { get; private set; }
        public string Name { get; private set; }

        public ETF(string tickreg, string name, string category)
        {
            this.Tickreg = tickreg;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Tickreg and Name joined by a tab, so "T1" and "Fund" give "T1\tFund".
                return string.Format("{0}\t{1}", this.Tickreg, this.Name);
            }
        }
    }
}
