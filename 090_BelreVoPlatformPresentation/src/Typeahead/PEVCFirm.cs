/*
 * Typeahead item for a firm in which three integer fields come first and thirteen text fields
 * follow. Each is assigned once by the constructor, and the final argument is stored as Category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class PevcFirm : TypeaheadDataSetItem
    {
        /// <summary>
        /// IsChild, IsShell and HasNews are integers stored as passed; this class does not
        /// interpret them.
        /// </summary>
        public int IsChild { get; private set; }
        public int IsShell { get; private set; }
        public int HasNews { get; private set; }
        public string FirmUid { get; private set; }
        public string FirmName { get; private set; }
        public string ShortNames { get; private set; }
        public string LocalNames { get; private set; }
        public string TradeNames { get; private set; }
        public string FormerNames { get; private set; }
        /// <summary>
        /// NumActivePortcos and AumUsd are held as strings, so no numeric conversion or validation
        /// happens here.
        /// </summary>
        public string NumActivePortcos { get; private set; }
        public string PeType { get; private set; }
        public string PeSubtype { get; private set; }
        public string AumUsd { get; private set; }
        public string TopInstrument { get; private set; }
        public string TopTransaction { get; private set; }
        public string Description { get; private set; }

        /// <summary>
        /// Argument order is fixed, with the three integers first and thirteen strings after;
        /// reordering adjacent strings compiles yet misplaces values.
        /// </summary>
        public PevcFirm(int isChild, int isShell, int hasNews, string firmUid, string firmName, string shortNames, string localNames, string tradeNames, string formerNames,
            string numActivePortcos, string peType, string peSubtype, string aumUsd, string topInstrument, string topTransaction, string description, string category)
        {
            this.IsChild = isChild;
            this.IsShell = isShell;
            this.HasNews = hasNews;
            this.FirmUid = firmUid;
            this.FirmName = firmName;
            this.ShortNames = shortNames;
            this.LocalNames = localNames;
            this.TradeNames = tradeNames;
            this.FormerNames = formerNames;
            this.NumActivePortcos = numActivePortcos;
            this.PeType = peType;
            this.PeSubtype = peSubtype;
            this.AumUsd = aumUsd;
            this.TopInstrument = topInstrument;
            this.TopTransaction = topTransaction;
            this.Description = description;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Text form uses FirmUid and FirmName, tab-separated; with "U1" and "Alpha" it is
                // "U1\tAlpha", and no other field appears.
                return string.Format("{0}\t{1}", this.FirmUid, this.FirmName);
            }
        }
    }
}
