/*
 * Holds per-character formats in a list that grows on demand: the single-index indexer appends
 * blank character formats until the index exists. The two-argument indexer reads it with a 1-based
 * start and only a length of one. Parsing appends one parsed character format per array element,
 * and serializing writes each element's own array into the matching slot.
 */
using System.Collections.Generic;
using EvtaTra.Utilities;
using DMUtilities.ExcelAccess.Base;
using EvtaTra.Utilities.ExtensionMethods;

namespace DMUtilities.ExcelAccess.ExcelCpp
{
  public class ExcelCharactersFormatCpp : List<IExcelCharacterFormat>, IExcelCharactersFormat, IArraySerializable
  {
    public IExcelCharacterFormat this[int index]
    {
      get
      {
        // Reading index 4 of a two-item list first appends three blank formats, so Count becomes
        // 5; even a getter call can change the list.
        while (index >= Count)
        {
          Add(new ExcelCharacterFormatCpp());
        }
        return base[index];
      }
      set
      {
        while (index >= Count)
        {
          Add(new ExcelCharacterFormatCpp());
        }
        base[index] = value;
      }
    }

    public IExcelCharacterFormat this[int start, int length]
    {
      get
      {
        if (length != 1)
        {
          Logger.LogWarning("Only length of one is currently supported.");
          return null;
        }
        // Start is 1-based: start 1 reads element 0.
        return this[start - 1];
      }
    }

    public System.Array ToVariantArray()
    {
      object[] ret = new object[Count];

      for (int i = 0; i < Count; i++)
      {
        if (this[i] == null)
        {
          continue;
        }
        var charFormat = this[i] as ExcelCharacterFormatCpp;
        // Elements of any other IExcelCharacterFormat type stay null in the output array.
        if (charFormat != null)
        {
          ret[i] = charFormat.ToVariantArray();
        }
      }
      return ret;
    }

    public static ExcelCharactersFormatCpp Parse(object source)
    {
      var ret = new ExcelCharactersFormatCpp();
      if (!ret.FromVariantArray(source as System.Array))
      {
        return null;
      }
      return ret;
    }

    public bool FromVariantArray(System.Array array)
    {
      if (array == null || array.Length == 0)
      {
        return false;
      }
      foreach (var item in array)
      {
        var p = ExcelCharacterFormatCpp.Parse(item);
        // Whatever Parse returns, null included, is appended, so items keep their array positions;
        // they follow any items already in the list.
        Add(p);
      }
      return true;
    }

    public static void AssertAreEqual(IExcelCharactersFormat a, IExcelCharactersFormat b)
    {
      // Both null is OK
      if (a == null && b == null)
      {
        return;
      }

      // One item is empty, the other one is null, also OK
      if (a == null && b.Count == 0)
      {
        return;
      }

      if (b == null && a.Count == 0)
      {
        return;
      }

      // Iterates over the longer count; a missing item on the shorter side is compared as a blank
      // format without growing either list.
      int count = System.Math.Max(a.Count, b.Count);
      for (int i = 1; i <= count; i++)
      {
        ExcelCharacterFormatCpp.AssertAreEqual(
          i <= a.Count ? a[i, 1] : new ExcelCharacterFormatCpp(),
          i <= b.Count ? b[i, 1] : new ExcelCharacterFormatCpp());
      }
    }
  }
}
