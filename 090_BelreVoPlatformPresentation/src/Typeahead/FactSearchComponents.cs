/*
 * Typeahead item carrying fourteen text fields and an integer Priority, each assigned exactly once
 * by the sixteen-argument constructor; the last argument becomes Category.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public class FactSearchComponents : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string DisplayName { get; private set; }
        public string Type { get; private set; }
        public string Stage { get; private set; }
        public string Shortcut { get; private set; }
        public string FileName { get; private set; }
        public string Description { get; private set; }
        public string ChartType { get; private set; }
        public string CAccess { get; private set; }
        /// <summary>
        /// The five keyword properties, graded from very high to very low, are stored as given;
        /// nothing here splits, ranks or weighs them.
        /// </summary>
        public string KeywordsVeryHigh { get; private set; }
        public string KeywordsHigh { get; private set; }
        public string KeywordsMedium { get; private set; }
        public string KeywordsLow { get; private set; }
        public string KeywordsVeryLow { get; private set; }
        /// <summary>
        /// Priority is the only integer field; this class stores it without reading or comparing
        /// it.
        /// </summary>
        public int Priority { get; private set; }

        /// <summary>
        /// Argument order must match exactly because many adjacent parameters are strings: swapping
        /// two of them compiles but silently stores values in the wrong properties.
        /// </summary>
        public FactSearchComponents(string name, string displayName, string type, string stage,
            string shortcut, string fileName, string description, string chartType, string cAccess, string keywordsVeryHigh,
            string keywordsHigh, string keywordsMedium, string keywordsLow, string keywordsVeryLow, int priority, string category)
        {
            this.Name = name;
            this.DisplayName = displayName;
            this.Type = type;
            this.Stage = stage;
            this.Shortcut = shortcut;
            this.FileName = fileName;
            this.Description = description;
            this.ChartType = chartType;
            this.CAccess = cAccess;
            this.KeywordsVeryHigh = keywordsVeryHigh;
            this.KeywordsHigh = keywordsHigh;
            this.KeywordsMedium = keywordsMedium;
            this.KeywordsLow = keywordsLow;
            this.KeywordsVeryLow = keywordsVeryLow;
            this.Priority = priority;
            this.Category = category;
        }

        public override string StringRepresentation
        {
            get
            {
                // Text form is Name, a tab, then DisplayName; with "n1" and "Shown" it is
                // "n1\tShown", and none of the keyword fields appear.
                return string.Format("{0}\t{1}", this.Name, this.DisplayName);
            }
        }
    }
}
