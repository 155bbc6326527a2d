namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for begin undo operation.
    /// </summary>
    public class BeginUndoOptions
    {
        /// <summary>
        /// Capture flags as bitwise integer.
        /// </summary>
        public int? CaptureFlags { get; set; }
    }
}
