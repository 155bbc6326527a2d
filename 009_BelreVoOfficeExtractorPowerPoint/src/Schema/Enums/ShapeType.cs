/*
 * One set of shape kinds for three properties, numbered implicitly from 0 in the listed order.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// Shape.Type, Shape.AutoShapeType and PlaceholderFormat.ContainedType.
    /// </summary>
    public enum ShapeType
    {
        /// <summary>
        /// Unknown is 0, so an unset ShapeType reads as Unknown.
        /// </summary>
        Unknown,
        AutoShape,
        Callout,
        Chart,
        Comment,
        Freeform,
        Group,
        EmbeddedOLEObject,
        FormControl,
        Line,
        LinkedOLEObject,
        LinkedPicture,
        OLEControlObject,
        Picture,
        Placeholder,
        TextEffect,
        Media,
        TextBox,
        ScriptAnchor,
        Table,
        Canvas,
        Diagram,
        Ink,
        InkComment,
        SmartArt,
        /// <summary>
        /// Mixed is not first here: it comes late in the list, at 25, and Slicer is 26.
        /// </summary>
        Mixed,
        Slicer
    }
}
