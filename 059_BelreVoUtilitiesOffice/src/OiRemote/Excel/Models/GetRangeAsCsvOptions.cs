namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the options for the getRangeAsCsv operation.
    /// </summary>
    public class GetRangeAsCsvOptions // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// The type of cell property to get.
        /// - 'value': Get cell values
        /// - 'formula': Get cell formulas
        /// - 'formatting': Get cell formatting information
        /// </summary>
        public CellPropertyType PropertyType { get; set; }
    }
}
