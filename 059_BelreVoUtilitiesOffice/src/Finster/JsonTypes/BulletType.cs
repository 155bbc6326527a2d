using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// A paragraph's bullet: shown or not, its kind, numbering style, hex color, relative size and character.
    /// </summary>
    internal class BulletType
    {
        internal enum TypeEnum
        {
            None,
            Numbered,
            Unnumbered
        }

        public bool? Visible { get; set; }
        public TypeEnum? Type { get; set; }
        public PpNumberedBulletStyle? Style { get; set; }
        public string Color { get; set; }
        public float? Size { get; set; }
        public int? Character { get; set; }
    }
}
