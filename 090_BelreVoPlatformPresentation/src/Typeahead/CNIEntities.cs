/*
 * Typeahead item for an entity with ID, company UID, ticker, identifier and two names, each
 * assigned once by the constructor. Category comes from the last argument and stays settable
 * through the base class.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class CNIEntities : TypeaheadDataSetItem
    {
        public string EntityID { get; private set; }
        public string CompUID { get; private set; }
        public string Ticker { get; private set; }
        public string Identifier { get; private set; }
        public string EntityProperName { get; private set; }
        public string EntityName { get; private set; }

        public CNIEntities(string entityID, string compUID, string ticker, string identifier, string entityProperName, string entityName, string category)
        {
            this.EntityID = entityID;
            this.CompUID = compUID;
            this.Ticker = ticker;
            this.Identifier = identifier;
            this.EntityProperName = entityProperName;
            this.EntityName = entityName;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Pairs EntityID with CompUID rather than with a name, tab-separated, so ticker
                // and names never reach this string; ID "E1" and UID "C9" give "E1\tC9".
                return string.Format("{0}\t{1}", this.EntityID, this.CompUID);
            }
        }
    }
}
