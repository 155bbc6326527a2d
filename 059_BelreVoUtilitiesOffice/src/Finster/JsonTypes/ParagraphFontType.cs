namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// A paragraph's font; a hex color, and what is left null stays as it is.
    /// </summary>
    internal class ParagraphFontType
    {
        public float? Size { get; set; }
        public string Family { get; set; }
        public string Color { get; set; }
        public bool? Bold { get; set; }
        public bool? Italic { get; set; }
        public bool? Underline { get; set; }
        public bool? AllCaps { get; set; }
    }
}
