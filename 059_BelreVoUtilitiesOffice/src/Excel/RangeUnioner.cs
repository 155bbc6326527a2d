namespace BelreVo.Utilities.Office.Excel
{
   using Microsoft.Office.Interop.Excel;

   /// <summary>
   /// Gathers ranges into one: their union (null until one is added).
   /// </summary>
   public class RangeUnioner
   {
      private readonly ExcelApplication _excel;
      private Range _union;

      public RangeUnioner(ExcelApplication excel)
      {
         _excel = excel;
      }

      public void Add(Range range)
      {
         if (range != null)
         {
            _union = _union == null ? range : _excel.Union(_union, range);
         }
      }

      public Range GetUnionedResult()
      {
         return _union;
      }
   }
}
