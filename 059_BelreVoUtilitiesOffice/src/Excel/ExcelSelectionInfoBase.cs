namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Base class to hold access to Excel specific selection information
    /// </summary>
    public abstract class ExcelSelectionInfoBase : OfficeSelectionInfoBase
    {
        public override OfficeSelectionApplication Application
        {
            get
            {
                return OfficeSelectionApplication.Excel;
            }
        }
    }
}
