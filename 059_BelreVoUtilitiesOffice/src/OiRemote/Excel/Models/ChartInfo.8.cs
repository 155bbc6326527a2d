namespace BelreVo.Utilities.Office.OiRemote.Excel.Models {
  public partial class ChartInfo : IWorkbookObject {
  }
}
