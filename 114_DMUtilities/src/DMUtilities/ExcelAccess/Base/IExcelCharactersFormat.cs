/*
 * Yields a character run for a given start and length, plus a count.
 */
namespace DMUtilities.ExcelAccess.Base
{
  public interface IExcelCharactersFormat 
  {
    IExcelCharacterFormat this[int start, int length] { get; }
    int Count { get; }
  }
}
