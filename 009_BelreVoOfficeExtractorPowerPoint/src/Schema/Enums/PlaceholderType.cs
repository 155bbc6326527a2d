/*
 * Names the placeholder types, numbered from 0 in the order written; Unknown comes first here, so
 * a default value reads as Unknown.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// PlaceholderFormat.Type.
    /// </summary>
    public enum PlaceholderType
    {
        Unknown,
        Mixed,
        Title,
        Body,
        CenterTitle,
        Subtitle,
        VerticalTitle,
        VerticalBody,
        Object,
        Chart,
        Bitmap,
        MediaClip,
        OrganizationChart,
        Table,
        SlideNumber,
        Header,
        Footer,
        Date,
        VerticalObject,
        /// <summary>
        /// Last, so Picture is numbered 19.
        /// </summary>
        Picture
    }
}
