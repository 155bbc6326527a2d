/*
 * Typeahead item for a formula record. Its twelve private-set properties, five of them integers,
 * and one public field are filled by the fourteen-argument constructor, whose last argument
 * becomes Category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class InfoSecDB : TypeaheadDataSetItem
    {
        /// <summary>
        /// Fl2FormWeight is a public field, not a property, so any caller can overwrite it after
        /// construction, unlike the private-set properties below.
        /// </summary>
        public string Fl2FormWeight;

        public string DocID { get; private set; }
        public string FormulaName { get; private set; }
        public string Description { get; private set; }
        public int IsScr { get; private set; }
        public int IsFql { get; private set; }

        //"internal" is a reserved word. "_internal" is intentional and convention
        public int Internal { get; private set; }
        public int IsEqScrUniv { get; private set; }
        public int IsDebtScrUniv { get; private set; }
        public string KeyItem { get; private set; }
        public string URank { get; private set; }
        public string CAccessFormCatLib { get; private set; }
        public string FlVerBitmask { get; private set; }

        /// <summary>
        /// fl2FormWeight arrives between cAccessFormCatLib and flVerBitmask, an order that differs
        /// from the member layout. Callers must follow this parameter list, since swapping adjacent
        /// strings still compiles.
        /// </summary>
        public InfoSecDB(string docID, string formulaName, string description, int isScr, int isFql,
            int _internal, int isEqScrUniv, int isDebtScrUniv, string keyItem,
            string uRank, string cAccessFormCatLib, string fl2FormWeight, string flVerBitmask, string category)
        {
            this.DocID = docID;
            this.FormulaName = formulaName;
            this.Description = description;
            this.IsScr = isScr;
            this.IsFql = isFql;
            this.Internal = _internal;
            this.IsEqScrUniv = isEqScrUniv;
            this.IsDebtScrUniv = isDebtScrUniv;
            this.KeyItem = keyItem;
            this.URank = uRank;
            this.CAccessFormCatLib = cAccessFormCatLib;
            this.Fl2FormWeight = fl2FormWeight;
            this.FlVerBitmask = flVerBitmask;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // DocID and FormulaName, tab-separated; "D1" and "Sum" give "D1\tSum", and the
                // description and integer fields are left out.
                return string.Format("{0}\t{1}", this.DocID, this.FormulaName);
            }
        }
    }
}
