/*
 * Plain data record for one table cell: text, spans, styles, actual column and numeric flag.
 */
namespace BelreVo.SDM.WPF.Model.General
{
    public class CellDef
    {
        public string text;
        public int colSpan;
        public int rowSpan;
        public CellStyles styles;
        public int actualCol;
        public bool isNumeric;
    }
}
