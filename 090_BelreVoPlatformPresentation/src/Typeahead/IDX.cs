/*
 * Typeahead item with an ID, a name, two integer fields (IsPrimary, FamilyOrder) and two text
 * fields (sector level, headline order). All are assigned once by the constructor, along with the
 * category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class IDX : TypeaheadDataSetItem
    {
        public string Id { get; private set; }
        public string Name { get; private set; }
        public int IsPrimary { get; private set; }
        public int FamilyOrder { get; private set; }
        public string SectorLevel { get; private set; }
        public string HeadlineOrder { get; private set; }

        public IDX(string id, string name, int isPrimary, int familyOrder, string sectorLevel, string headlineOrder, string category)
        {
            this.Id = id;
            this.Name = name;
            this.IsPrimary = isPrimary;
            this.FamilyOrder = familyOrder;
            this.SectorLevel = sectorLevel;
            this.HeadlineOrder = headlineOrder;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Text form is Id and Name joined by a tab; the integer and ordering fields are
                // stored but left out, for example "I1\tIndex One".
                return string.Format("{0}\t{1}", this.Id, this.Name);
            }
        }
    }
}
