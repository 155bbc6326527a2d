/*
 * Typeahead item shaped like the advisor item: an entity ID, name and company UID, set only by the
 * constructor, plus the category from the final argument.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class CNIOtherRoles : TypeaheadDataSetItem
    {
        public string AdvisorEntityID { get; private set; }
        public string AdvisorEntityName { get; private set; }
        public string AdvisorCompUID { get; private set; }

        public CNIOtherRoles(string advisorEntityID, string advisorEntityName, string advisorCompUID, string category)
        {
            this.AdvisorEntityID = advisorEntityID;
            this.AdvisorEntityName = advisorEntityName;
            this.AdvisorCompUID = advisorCompUID;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Tab-joins ID and name and leaves AdvisorCompUID out, so ID "A2" with name "Beta"
                // becomes "A2\tBeta".
                return string.Format("{0}\t{1}", this.AdvisorEntityID, this.AdvisorEntityName);
            }
        }
    }
}
