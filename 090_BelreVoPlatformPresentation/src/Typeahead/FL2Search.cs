/*
 * Typeahead item with seven text fields (name, description, type, CAccess, build label, library,
 * source), all fixed by the constructor. It also holds the category, which the base class exposes
 * with a public setter.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class FL2Search : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Description { get; private set; }
        public string Type { get; private set; }
        public string CAccess { get; private set; }
        public string BuildLabel { get; private set; }
        public string Library { get; private set; }
        public string Source { get; private set; }

        public FL2Search(string name, string description, string type, string cAccess,
            string buildLabel, string library, string source, string category)
        {
            this.Name = name;
            this.Description = description;
            this.Type = type;
            this.CAccess = cAccess;
            this.BuildLabel = buildLabel;
            this.Library = library;
            this.Source = source;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Only Name and Description appear, tab-separated. The other five fields never
                // reach this text, so two items that differ only in Library or Source produce
                // identical strings.
                return string.Format("{0}\t{1}", this.Name, this.Description);
            }
        }
    }
}
