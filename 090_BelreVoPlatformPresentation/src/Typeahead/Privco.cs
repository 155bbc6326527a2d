/*
 * Defines a private-company typeahead item and two subclasses that take identical arguments and
 * add no members. The subclasses differ from Privco only in their runtime type, while the base
 * supplies every field and the text form.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class Privco : TypeaheadDataSetItem
    {
        /// <summary>
        /// Is2Entity is a public field rather than a private-set property, so it can be changed
        /// after construction; it is filled from the thirteenth constructor argument.
        /// </summary>
        public int Is2Entity;

        public string Feid { get; private set; }
        public string EntityNameProper { get; private set; }
        /// <summary>
        /// The constructor parameter entityNameShort is stored in this property.
        /// </summary>
        public string EntityShortName { get; private set; }
        public string LocalNames { get; private set; }
        public string TradeNames { get; private set; }
        public string FormerNames { get; private set; }
        public string Website { get; private set; }
        public string RevenueUSD { get; private set; }
        public string Position { get; private set; }
        public string FfCovered { get; private set; }
        public string PevcBacked { get; private set; }
        /// <summary>
        /// HasNews is an integer stored as passed; nothing here tests it.
        /// </summary>
        public int HasNews { get; private set; }

        /// <summary>
        /// Eleven strings precede the two integers hasNews and is2Entity, and category comes last;
        /// adjacent strings can be swapped without a compile error.
        /// </summary>
        public Privco(string feid, string entityNameProper, string entityNameShort, string localNames, string tradeNames, string formerNames, string website, string revenueUSD,
            string position, string ffCovered, string pevcBacked, int hasNews, int is2Entity, string category)
        {
            this.Feid = feid;
            this.EntityNameProper = entityNameProper;
            this.EntityShortName = entityNameShort;
            this.LocalNames = localNames;
            this.TradeNames = tradeNames;
            this.FormerNames = formerNames;
            this.Website = website;
            this.RevenueUSD = revenueUSD;
            this.Position = position;
            this.FfCovered = ffCovered;
            this.PevcBacked = pevcBacked;
            this.HasNews = hasNews;
            this.Is2Entity = is2Entity;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Feid and EntityNameProper joined by a tab, as in "F4\tBeta"; both subclasses
                // inherit this unchanged.
                return string.Format("{0}\t{1}", this.Feid, this.EntityNameProper);
            }
        }
    }

    /// <summary>
    /// Adds nothing: every argument passes straight to the Privco constructor, so fields and text
    /// form match the base.
    /// </summary>
    public class PrivcoInRegistration : Privco
    {
        public PrivcoInRegistration(string feid, string entityNameProper, string entityNameShort, string localNames, string tradeNames, string formerNames, string website, string revenueUSD,
            string position, string ffCovered, string pevcBacked, int hasNews, int is2Entity, string category)
            : base(feid, entityNameProper, entityNameShort, localNames, tradeNames, formerNames, website, revenueUSD,
            position, ffCovered, pevcBacked, hasNews, is2Entity, category)
        {
        }
    }

    /// <summary>
    /// Like the sibling subclass, it has a pass-through constructor and no members of its own;
    /// PevcBacked still holds whatever string the caller supplies.
    /// </summary>
    public class PrivcoPevcBacked : Privco
    {
        public PrivcoPevcBacked(string feid, string entityNameProper, string entityNameShort, string localNames, string tradeNames, string formerNames, string website, string revenueUSD,
            string position, string ffCovered, string pevcBacked, int hasNews, int is2Entity, string category)
            : base(feid, entityNameProper, entityNameShort, localNames, tradeNames, formerNames, website, revenueUSD,
            position, ffCovered, pevcBacked, hasNews, is2Entity, category)
        {
        }
    }
}
