namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options to add a named object in excel
    /// </summary>
    public class AddNamedObjectOptions : NamedObjectOptionsBase
    {
        /// <summary>
        /// Gets or sets a value indicating whether the named range should be visible
        /// </summary>
        public bool IsVisible { get; set; } = true;
    }
}
