/*
 * Typeahead item keyed on a parent entity. Its ID, name and company UID are assigned only in the
 * constructor, and the category argument goes to the base Category property.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class CNIParentAdvisors : TypeaheadDataSetItem
    {
        public string AdvisorParentEntityID { get; private set; }
        public string AdvisorParentEntityName { get; private set; }
        public string AdvisorParentCompUID { get; private set; }

        public CNIParentAdvisors(string advisorParentEntityID, string advisorParentEntityName, string advisorParentCompUID, string category)
        {
            this.AdvisorParentEntityID = advisorParentEntityID;
            this.AdvisorParentEntityName = advisorParentEntityName;
            this.AdvisorParentCompUID = advisorParentCompUID;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Text form is the parent ID and parent name separated by one tab character, for
                // example "P1\tGamma"; the company UID is left out.
                return string.Format("{0}\t{1}", this.AdvisorParentEntityID, this.AdvisorParentEntityName);
            }
        }
    }
}
