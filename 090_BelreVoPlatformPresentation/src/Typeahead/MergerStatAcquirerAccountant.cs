/*
 * Typeahead item with five advisor fields (ID, company UID, ultimate parent, short name and full
 * name), each assigned once by the constructor, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class MergerStatAcquirerAccountant : TypeaheadDataSetItem
    {
        public string AdvisorID { get; private set; }
        public string AdvisorCompUID { get; private set; }
        public string AdvisorUltimateParent { get; private set; }
        public string AdvisorName { get; private set; }
        public string AdvisorFullName { get; private set; }

        public MergerStatAcquirerAccountant(string advisorID, string advisorCompUID, string advisorUltimateParent, string advisorName, string advisorFullName, string category)
        {
            this.AdvisorID = advisorID;
            this.AdvisorCompUID = advisorCompUID;
            this.AdvisorUltimateParent = advisorUltimateParent;
            this.AdvisorName = advisorName;
            this.AdvisorFullName = advisorFullName;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Pairs AdvisorID with AdvisorCompUID, not with a name; neither name nor the
                // ultimate parent appears, so ID "A5" and UID "C5" give "A5\tC5".
                return string.Format("{0}\t{1}", this.AdvisorID, this.AdvisorCompUID);
            }
        }
    }
}
