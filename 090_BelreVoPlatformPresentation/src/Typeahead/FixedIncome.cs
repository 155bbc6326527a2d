/*
 * Typeahead item for an issue, holding default ID, issue name, status, class code and parent ID,
 * all set only by the constructor, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class FixedIncome : TypeaheadDataSetItem
    {
        public string DefaultID { get; private set; }
        public string IssueName { get; private set; }

        public string IssueStatus { get; private set; }
        public string ClassCode { get; private set; }

        public string ParentID { get; private set; }

        public FixedIncome(string defaultID, string issueName, string issueStatus, string classCode, string parentID, string category)
        {
            this.DefaultID = defaultID;
            this.IssueName = issueName;
            this.IssueStatus = issueStatus;
            this.ClassCode = classCode;
            this.ParentID = parentID;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // DefaultID and IssueName, tab-separated; status, class code and ParentID are
                // omitted, so "D1" and "Bond A" give "D1\tBond A".
                return string.Format("{0}\t{1}", this.DefaultID, this.IssueName);
            }
        }
    }
}
