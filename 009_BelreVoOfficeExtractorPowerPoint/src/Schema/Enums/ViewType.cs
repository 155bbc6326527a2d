/*
 * Window view kinds numbered from 0; Slide is the default, UknownValue is 12.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// View.Type.
    /// </summary>
    public enum ViewType
    {
        Slide,
        SlideMaster,
        NotesPage,
        HandoutMaster,
        NotesMaster,
        Outline,
        SlideSorter,
        TitleMaster,
        /// <summary>
        /// Normal is 8, so it is not the default value.
        /// </summary>
        Normal,
        PrintPreview,
        Thumbnails,
        MasterThumbnails,
        UknownValue
    }
}
