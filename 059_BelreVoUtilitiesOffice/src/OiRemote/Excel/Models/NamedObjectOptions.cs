namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for getting named excel objects
    /// </summary>
    public sealed class NamedObjectOptions
    {
        /// <summary>
        /// Gets or sets the values of Excel Name object properties to expose on object
        /// https://docs.microsoft.com/en-us/office/vba/api/excel.name
        /// </summary>
        public string[] Properties { get; set; }
    }
}
