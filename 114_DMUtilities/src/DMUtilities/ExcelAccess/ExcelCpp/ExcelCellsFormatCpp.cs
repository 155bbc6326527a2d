/*
 * Holds one range format per cell in a list read by 1-based cell number, and converts the whole
 * list to and from an array with one slot per cell, each cell parsed or flattened by the range
 * format type.
 */
using System;
using System.Collections.Generic;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;
using DMUtilities.ExcelAccess.Base;

namespace DMUtilities.ExcelAccess.ExcelCpp
{
  public class ExcelCellsFormatCpp : List<IExcelRangeFormat>, IArraySerializable, IExcelCellsFormat
  {
    public ExcelCellsFormatCpp(int count, bool shouldFillWithDummyObjects) : base(count)
    {
      // Count 0 or less gives an empty list, as does count 1 without dummies; otherwise count
      // blank cells are added, e.g. count 3 gives cells 1 to 3.
      if (count <= 1 && !shouldFillWithDummyObjects)
      {
        return;
      }

      for (var i = 0; i < count; i++)
      {
        Add(new ExcelRangeFormatCpp(shouldFillWithDummyObjects));
      }
    }

    public ExcelCellsFormatCpp()
    {
    }

    public IExcelRangeFormat this[int cellNum]
    {
      // Cell 1 is element 0; this indexer hides the 0-based list indexer for callers of this type.
      get { return base[cellNum - 1]; }
    }

    public static ExcelCellsFormatCpp Parse(object source)
    {
      try
      {
        Array array = source as Array;

        if (array == null || array.Length == 0)
        {
          return null;
        }

        var ret = new ExcelCellsFormatCpp();

        foreach (var cell in array)
        {
          ret.Add(ExcelRangeFormatCpp.Parse(cell));
        }

        return ret;
      }
      catch (Exception e)
      {
        Logger.LogDebug("Failed to parse ExcelCellsFormatCpp", e);
        return null;
      }
    }

    public Array ToVariantArray()
    {
      try
      {
        if (Count == 0)
        {
          // An empty list serializes to null, not to an empty array.
          return null;
        }

        Array arr = new object[Count];

        for (var i = 0; i < Count; i++)
        {
          arr.SetIArraySerializableValue(i, this[i + 1]);
        }

        return arr;
      }
      catch (Exception e)
      {
        Logger.LogDebug("Failed to serialize ExcelCellsFormatCpp to array", e);
        return null;
      }
    }

  }
}
