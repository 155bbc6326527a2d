namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// A font to apply; a hex color, and what is left null stays as it is.
    /// </summary>
    internal class FontDefinition
    {
        public string Name { get; set; }
        public float? Size { get; set; }
        public string Color { get; set; }
        public bool? Bold { get; set; }
        public bool? Italic { get; set; }
        public bool? AllCaps { get; set; }
    }
}
