/*
 * Typeahead item with indices, description, an integer IsPrimary, three text ordering fields and a
 * name, all assigned once by the constructor, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class MqIdx : TypeaheadDataSetItem
    {
        public string Indices { get; private set; }
        public string Description { get; private set; }
        public int IsPrimary { get; private set; }
        /// <summary>
        /// FamilyOrder is text here while IsPrimary is an integer; both are stored as given, with
        /// no parsing.
        /// </summary>
        public string FamilyOrder { get; private set; }
        public string SectorLevel { get; private set; }
        public string HeadlineOrder { get; private set; }
        public string Name { get; private set; }

        public MqIdx(string indices, string description, int isPrimary, string familyOrder, string sectorLevel, string headlineOrder, string name, string category)
        {
            this.Indices = indices;
            this.Description = description;
            this.IsPrimary = isPrimary;
            this.FamilyOrder = familyOrder;
            this.SectorLevel = sectorLevel;
            this.HeadlineOrder = headlineOrder;
            this.Name = name;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Indices and Description joined by a tab; Name and the ordering fields are
                // omitted, as in "I2\tWorld".
                return string.Format("{0}\t{1}", this.Indices, this.Description);
            }
        }
    }
}
