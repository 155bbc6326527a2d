namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// A run of text in a cell, with its font.
    /// </summary>
    internal class TextRunType
    {
        public string Text { get; set; }
        public FontDefinition Font { get; set; }
    }
}
