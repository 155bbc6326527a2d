/*
 * A previewer that does nothing: it paints no highlight, writes no contents and has nothing to
 * clear.
 */
namespace BelreVo.TaskPane.Lib.Excel
{
    public class ExcelNoPreviewer : IExcelPreviewer
    {
        public bool RequiresOutputRange
        {
            get
            {
                // Reports that no output range is needed, unlike ExcelHighlighter.
                return false;
            }
        }

        public void HighlightSelection(IExcelOutputRange range)
        {
        }

        public void WarningHighlightSelection(IExcelOutputRange range)
        {
        }

        public bool PreviewContents(IExcelOutputRange range)
        {
            // Reports success although nothing is written.
            return true;
        }

        public void Clear()
        {
        }

        public void Dispose()
        {
        }
    }
}
