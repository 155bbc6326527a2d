/*
 * Keeps an allow flag for each of 25 range format slots, indexed by the numeric value of
 * ExcelRangeFormatArrayIndex. The flags start all true or all false, AllowIndex turns single slots
 * on, and the flags are handed out as a plain bool array.
 */
using DMUtilities.ExcelAccess.Base;
using BelreVo.Interop.DMNative;
using System.Linq;

namespace DMUtilities.ExcelAccess.ExcelCpp
{
  public class RangeFormatFilter
  {
    private bool[] _whitelist = new bool[25];

    private RangeFormatFilter(bool defaultValue)
    {
      for (int i = 0; i < _whitelist.Length; i++)
      {
        _whitelist[i] = defaultValue;
      }
    }

    public static RangeFormatFilter MostPermissive()
    {
      return new RangeFormatFilter(true);
    }

    public static RangeFormatFilter LeastPermissive()
    {
      // Starts with every slot blocked, then allows only these five.
      var ret = new RangeFormatFilter(false);

      ret.AllowIndex(ExcelRangeFormatArrayIndex.Name);
      ret.AllowIndex(ExcelRangeFormatArrayIndex.Borders);
      ret.AllowIndex(ExcelRangeFormatArrayIndex.Cells);
      ret.AllowIndex(ExcelRangeFormatArrayIndex.Characters);
      ret.AllowIndex(ExcelRangeFormatArrayIndex.Rows);
      return ret;
    }

    public void AllowIndex(ExcelRangeFormatArrayIndex index)
    {
      if (!IsIndexValid(index))
      {
        throw new System.ArgumentOutOfRangeException(nameof(index));
      }
      _whitelist[(int) index] = true;
    }

    internal bool IsAllowed(ExcelRangeFormatArrayIndex index)
    {
      // No range check here; a value outside 0 to 24 throws IndexOutOfRangeException.
      return (_whitelist[(int) index]);
    }

    public object ToVariantObject()
    {
      // ToArray returns a copy, so changes made by the receiver do not reach this filter.
      return _whitelist.ToArray();
    }

    private bool IsIndexValid(ExcelRangeFormatArrayIndex index)
    {
      int intIndex = (int) index;
      return  intIndex >= 0 && intIndex < _whitelist.Length;
    }
  }
}
