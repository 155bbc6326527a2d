/*
 * Typeahead item for a person: UID, full name, primary company UID, primary company and primary
 * title, all fixed at construction, plus the category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class People : TypeaheadDataSetItem
    {
        public string PersonUID { get; private set; }
        public string FullName { get; private set; }
        public string PrimaryCompUID { get; private set; }
        public string PrimaryCompany { get; private set; }
        public string PrimaryTitle { get; private set; }

        public People(string personUID, string fullName, string primaryCompUID, string primaryCompany, string primaryTitle, string category)
        {
            this.PersonUID = personUID;
            this.FullName = fullName;
            this.PrimaryCompUID = primaryCompUID;
            this.PrimaryCompany = primaryCompany;
            this.PrimaryTitle = primaryTitle;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // PersonUID then FullName with one tab; company and title fields are left out, so
                // "P7" and "Name" give "P7\tName".
                return string.Format("{0}\t{1}", this.PersonUID, this.FullName);
            }
        }
    }
}
