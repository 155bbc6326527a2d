namespace BelreVo.LEO.CoiHook.Fql
{
  /// <summary>
  /// A backend of the =FDS formulas: fetches their results (IFqlFetcher) and drives a refresh
  /// (IFqlHelper). The workbook cache holds one per workbook.
  /// </summary>
  public interface IFdsFql : IFqlFetcher, IFqlHelper
  {
  }
}
