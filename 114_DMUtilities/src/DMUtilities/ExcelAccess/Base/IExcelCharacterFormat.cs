/*
 * Pairs a run of cell text with the font applied to it.
 */
namespace DMUtilities.ExcelAccess.Base
{
  public interface IExcelCharacterFormat
  {
    string Text { get; }
    IExcelFontFormat Font { get; }
  }
}
