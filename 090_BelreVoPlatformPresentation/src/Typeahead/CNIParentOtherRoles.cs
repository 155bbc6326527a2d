/*
 * Typeahead item with the same three parent-entity fields as the parent advisor item, each
 * assigned once in the constructor. It also holds the category, which the base class keeps
 * publicly settable.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class CNIParentOtherRoles : TypeaheadDataSetItem
    {
        public string AdvisorParentEntityID { get; private set; }
        public string AdvisorParentEntityName { get; private set; }
        public string AdvisorParentCompUID { get; private set; }

        public CNIParentOtherRoles(string advisorParentEntityID, string advisorParentEntityName, string advisorParentCompUID, string category)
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
                // Emits parent ID, a tab, then parent name; with ID "P3" and name "Delta" the
                // result is "P3\tDelta", and the company UID is not included.
                return string.Format("{0}\t{1}", this.AdvisorParentEntityID, this.AdvisorParentEntityName);
            }
        }
    }
}
