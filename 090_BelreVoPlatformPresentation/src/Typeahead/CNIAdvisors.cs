/*
 * Typeahead item holding an advisor entity ID, name and company UID. These have private setters,
 * so only the constructor assigns them, while Category, also set here, stays publicly settable on
 * the base class.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class CNIAdvisors : TypeaheadDataSetItem
    {
        public string AdvisorEntityID { get; private set; }
        public string AdvisorEntityName { get; private set; }
        public string AdvisorCompUID { get; private set; }

        public CNIAdvisors(string advisorEntityID, string advisorEntityName, string advisorCompUID, string category)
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
                // Joins ID and name with a tab, so ID "A1" and name "Acme" yield "A1\tAcme"; a
                // null part formats as empty text.
                return string.Format("{0}\t{1}", this.AdvisorEntityID, this.AdvisorEntityName);
            }
        }
    }
}
