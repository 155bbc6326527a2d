namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// OiRemote comment options
    /// </summary>
    public class SetCommentNoteOptions
    {
        /// <summary>
        /// Gets or sets the comment text.
        /// </summary>
        public string Text { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether on true we will replace existing comment or note with the new content. On false, the command  would fail if a comment or note exits at the target cell. Default is false.
        /// </summary>
        public bool ReplaceExisting { get; set; }
    }

    /// <summary>
    /// OiRemote note options
    /// </summary>
    public class SetNoteOptions : SetCommentNoteOptions
    {
    }

    /// <summary>
    /// OiRemote comment options
    /// </summary>
    public class SetCommentOptions : SetCommentNoteOptions
    {
    }
}
