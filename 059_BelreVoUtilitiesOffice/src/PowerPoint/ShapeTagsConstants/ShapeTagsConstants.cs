namespace BelreVo.Utilities.Office.PowerPoint.ShapeTagsConstants
{
    /// <summary>
    /// These strings are tag and attribute names written into presentations, so changing one stops
    /// saved files from being recognised.
    /// </summary>
    public static class ShapeTagsConstants
    {
        // Tags
        public const string SmartComponentTag = "SMARTCOMPTAG";

        /// <summary>
        /// deprecated, was apparently only used until SmartComponents removed the dm-chrome
        /// </summary>
        public const string WidthTag = "DMSHAPEWIDTH";

        /// <summary>
        /// The Flexible tags below mark links that are refreshed when the presentation is selected
        /// or opened; these are the plain ones.
        /// </summary>
        public const string PreslinkTag = "DMSOFTTAG";

        public const string PreslinkTextTag = "DMTEXTLINKS";

        /// <summary>
        /// for text links to be updated on selecting/opening a presentation
        /// </summary>
        public const string PreslinkTextFlexibleTag = "DMTEXTLINKSFLEXIBLE";

        /// <summary>
        /// for chart/content links to be updated on selecting/opening a presentation
        /// </summary>
        public const string PreslinkFlexibleTag = "DMSOFTTAGFLEXIBLE";

        // Attributes
        public const string TitleIDAttribute = "TitleShapeID";

        // XML definition
        public const string SourceLandMarkXMLTag = "SrcLMs";

        public const string SmartComponentFormatTag = "SMARTCOMPFORM";
        /// <summary>
        /// This is the placeholder text shown for a text link.
        /// </summary>
        public const string PreslinkDefaultTextAttribute = "…";
        public const string SmartComponentAttributeTag = "SMARTCOMPATTR";
        public const string SmartComponentMenuTextAttribute = "DisplayName";
        public const string SmartComponentMenuTypeAttribute = "ContentType";
    }
}
