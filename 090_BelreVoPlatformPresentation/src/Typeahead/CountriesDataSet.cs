/*
 * Typeahead item storing a Countries value and a Name, both set only by the constructor, plus the
 * category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class CountriesDataSet : TypeaheadDataSetItem
    {
        public string Countries { get; private set; }
        public string Name { get; private set; }

        public CountriesDataSet(string countries, string name, string category)
        {
            this.Countries = countries;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Countries value, a tab, then Name; a null value formats as empty, giving
                // "\tName" when Countries is null.
                return string.Format("{0}\t{1}", this.Countries, this.Name);
            }
        }
    }
}
