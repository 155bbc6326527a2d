/*
 * Typeahead item with TickReg and Name fields, both fixed at construction, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class Commodities : TypeaheadDataSetItem
    {
        public string TickReg { get; private set; }
        public string Name { get; private set; }

        public Commodities(string tickreg, string name, string category)
        {
            this.TickReg = tickreg;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // TickReg then Name, tab-separated, so "T1" and "Oil" give "T1\tOil".
                return string.Format("{0}\t{1}", this.TickReg, this.Name);
            }
        }
    }
}
