/*
 * Typeahead item with the same three company fields as the acquirer item, fixed at construction,
 * plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class MergerStatTargetAll : TypeaheadDataSetItem
    {
        public string CompanyFeid { get; private set; }
        public string CompanyID { get; private set; }
        public string CompanyName { get; private set; }

        public MergerStatTargetAll(string companyFeid, string companyID, string companyName, string category)
        {
            this.CompanyFeid = companyFeid;
            this.CompanyID = companyID;
            this.CompanyName = companyName;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Joins CompanyFeid and CompanyID with a tab and leaves CompanyName out, so "F2"
                // and "C2" give "F2\tC2".
                return string.Format("{0}\t{1}", this.CompanyFeid, this.CompanyID);
            }
        }
    }
}
