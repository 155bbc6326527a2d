/*
 * Bounds a table cell range by start and end row and column indexes, each optional.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class CellRangeDto
    {
        public int? StartRowIndex { get; set; }

        public int? EndRowIndex { get; set; }

        public int? StartColumnIndex { get; set; }

        public int? EndColumnIndex { get; set; }
    }
}
