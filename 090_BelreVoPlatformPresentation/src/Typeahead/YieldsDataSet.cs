/*
 * Typeahead item holding Yields and Name, fixed at construction, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class YieldsDataSet : TypeaheadDataSetItem
    {
        public string Yields { get; private set; }
        public string Name { get; private set; }

        public YieldsDataSet(string yields, string name, string category)
        {
            this.Yields = yields;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Yields then Name separated by a tab, so "Y1" and "Curve" give "Y1\tCurve".
                return string.Format("{0}\t{1}", this.Yields, this.Name);
            }
        }
    }
}
