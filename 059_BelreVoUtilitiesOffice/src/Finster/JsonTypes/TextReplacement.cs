namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// Text to find in a shape and what replaces it; an empty find fills an empty shape.
    /// </summary>
    internal class TextReplacement
    {
        public string Find { get; set; }
        public string Replace { get; set; }
    }
}
