namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// An object that belongs to a workbook.
    /// </summary>
    public interface IWorkbookObject
    {
        /// <summary>
        /// Tells the concrete kind of a workbook object apart once it has been serialized.
        /// </summary>
        string Type { get; }
    }
}
