/*
 * Groups three range addresses, kept as public fields rather than properties, for creating a data
 * table.
 */
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class CreateDataTableOptions
    {
        public RangeReferenceAddress TableArea;
        public RangeReferenceAddress RowInputCell;
        public RangeReferenceAddress ColumnInputCell;
    }
}
