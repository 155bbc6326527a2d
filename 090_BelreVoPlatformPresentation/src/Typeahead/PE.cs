/*
 * Typeahead item for an entity with FEID, proper and short names, local, trade and former names,
 * position, two active-related text fields and an integer HasNews. All eleven arguments, including
 * the category, are assigned once by the constructor.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class PE : TypeaheadDataSetItem
    {
        public string Feid { get; private set; }
        public string EntityNameProper { get; private set; }
        public string EntityNameShort { get; private set; }
        public string LocalNames { get; private set; }
        public string TradeNames { get; private set; }
        public string FormerNames { get; private set; }
        public string Position { get; private set; }
        public string ActivePC { get; private set; }
        public string ActiveFunds { get; private set; }
        /// <summary>
        /// HasNews is an integer stored exactly as passed; nothing in this class tests it.
        /// </summary>
        public int HasNews { get; private set; }

        /// <summary>
        /// Nine string parameters come before the integer, so swapping neighbouring strings
        /// compiles but puts values in the wrong properties.
        /// </summary>
        public PE(string feid, string entityNameProper, string entityNameShort, string localNames, string tradeNames, string formerNames, string position,
            string activePC, string activeFunds, int hasNews, string category)
        {
            this.Feid = feid;
            this.EntityNameProper = entityNameProper;
            this.EntityNameShort = entityNameShort;
            this.LocalNames = localNames;
            this.TradeNames = tradeNames;
            this.FormerNames = formerNames;
            this.Position = position;
            this.ActivePC = activePC;
            this.ActiveFunds = activeFunds;
            this.HasNews = hasNews;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Feid and EntityNameProper, tab-separated; the short, local, trade and former
                // names are not included, as in "F9\tAcme Ltd".
                return string.Format("{0}\t{1}", this.Feid, this.EntityNameProper);
            }
        }
    }
}
