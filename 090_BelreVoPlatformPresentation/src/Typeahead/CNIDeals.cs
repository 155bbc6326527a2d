/*
 * Typeahead item for a deal that stores deal ID, display ID, company UID and two entity names, all
 * fixed at construction. Only the two deal IDs make up its text form.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class CNIDeals : TypeaheadDataSetItem
    {
        public string DealID { get; private set; }
        public string DealIDDisplay { get; private set; }
        public string CompUID { get; private set; }
        public string EntityProperName { get; private set; }
        public string EntityName { get; private set; }

        public CNIDeals(string dealID, string dealIDDisplay, string compUID, string entityProperName, string entityName, string category)
        {
            this.DealID = dealID;
            this.DealIDDisplay = dealIDDisplay;
            this.CompUID = compUID;
            this.EntityProperName = entityProperName;
            this.EntityName = entityName;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Only the two deal identifiers appear, tab-separated; neither entity name nor
                // CompUID is included, so ID "D7" with display "D-7" gives "D7\tD-7".
                return string.Format("{0}\t{1}", this.DealID, this.DealIDDisplay);
            }
        }
    }
}
