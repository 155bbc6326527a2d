/*
 * Holds the borders format of an Excel range: line style, weight, color index and color, plus one
 * border format per border position in a dictionary keyed by Excel's border index. Its
 * serialization array has twelve slots: the scalar values sit in slots 0, 1, 10 and 11, and slots
 * 2 to 9 hold nested border arrays in BorderIndexArray order, which both translation helpers rely
 * on. Parse fills a fresh instance through ParseField and the checked setters, then marks it
 * deserialized so later writes throw; ToVariantArray rebuilds the same layout.
 */
using DMUtilities.ExcelAccess.Base;
using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Linq;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;
namespace DMUtilities.ExcelAccess.ExcelCpp
{
  public class ExcelBordersFormatCpp : IExcelBordersFormat, IArraySerializable
  {
    public enum ExcelBordersFormatArrayIndex
    {
      LineStyle = 0,
      Weight = 1,
      DiagnalUp = 2,
      DiagnalDown = 3,
      EdgeTop = 4,
      EdgeBottom = 5,
      EdgeLeft = 6,
      EdgeRight = 7,
      InsideVertical = 8,
      InsideHorizontal = 9,
      ColorIndex = 10,
      Color = 11
    }

    /// <summary>
    /// Counts the enum members, giving twelve; Parse reads and ToVariantArray writes exactly this
    /// many slots.
    /// </summary>
    private static readonly int SourceArrayLength = Enum.GetValues(typeof(ExcelBordersFormatArrayIndex)).Cast<ExcelBordersFormatArrayIndex>().Count();

    /// <summary>
    /// The order must follow the enum from DiagnalUp to InsideHorizontal, since a border's array
    /// slot is its position here plus 2.
    /// </summary>
    public static readonly XlBordersIndex[] BorderIndexArray = new[]
    {
      XlBordersIndex.xlDiagonalUp,
      XlBordersIndex.xlDiagonalDown,
      XlBordersIndex.xlEdgeTop,
      XlBordersIndex.xlEdgeBottom,
      XlBordersIndex.xlEdgeLeft,
      XlBordersIndex.xlEdgeRight,
      XlBordersIndex.xlInsideVertical,
      XlBordersIndex.xlInsideHorizontal
    };

    private int? _lineStyle;
    private int? _weight;
    private int? _colorIndex;
    private double? _color;
    private readonly Dictionary<XlBordersIndex, IExcelBorderFormat> _borders;

    protected readonly DeserializedObjectWritableAccessChecker AccessChecker = new DeserializedObjectWritableAccessChecker();

    /// <summary>
    /// With fillWithDummyBorderFormat, every position in BorderIndexArray gets a blank border
    /// format, so lookups by position succeed; otherwise the dictionary starts empty.
    /// </summary>
    public ExcelBordersFormatCpp(bool fillWithDummyBorderFormat = false)
    {
      _borders = new Dictionary<XlBordersIndex, IExcelBorderFormat>();

      if (!fillWithDummyBorderFormat)
      {
        return;
      }

      foreach (var borderIndex in BorderIndexArray)
      {
        _borders.Add(borderIndex, new ExcelBorderFormatCpp());
      }
    }

    public int? Weight
    {
      get { return _weight; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _weight = value;
      }
    }

    public double? Color
    {
      get { return _color; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _color = value;
      }
    }

    public IExcelBorderFormat this[XlBordersIndex index] => _borders[index];

    public int? ColorIndex
    {
      get { return _colorIndex; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _colorIndex = value;
      }
    }

    public int? LineStyle
    {
      get { return _lineStyle; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _lineStyle = value;
      }
    }

    /// <summary>
    /// Dictionary.Add throws ArgumentException for a position already present, so each border can
    /// be added once.
    /// </summary>
    public void Add(XlBordersIndex index, IExcelBorderFormat format)
    {
      AccessChecker.CheckWritableAccess();
      _borders.Add(index, format);
    }

    public static ExcelBordersFormatCpp Parse(object source)
    {
      try
      {
        var arr = source as object[];
        if (arr == null)
        {
          return null;
        }

        var ret = new ExcelBordersFormatCpp();

        // An array shorter than twelve throws IndexOutOfRangeException here, which the outer catch
        // logs before returning null; elements beyond twelve are ignored.
        for (int index = 0; index < SourceArrayLength; index++)
        {
          object value = arr[index];
          ParseField(index, value, ret);
        }

        // Marking must come after the loop, because ParseField writes through the checked setters
        // and Add, which throw once the flag is set.
        ret.AccessChecker.MarkAsDeserialized();
        return ret;
      }
      catch (Exception e)
      {
        Logger.LogError("Failed to parse ExcelBordersFormatCpp", e);
        return null;
      }
    }

    private static void ParseField(int index, object value, ExcelBordersFormatCpp target)
    {
      // Null and DBNull slots are skipped, leaving that field null or that border absent.
      if (value == null || value is DBNull)
      {
        return;
      }
      try
      {
        var enumIndex = ArraySerializableHelper.ParsePropertyEnumIndex<ExcelBordersFormatArrayIndex>(index, target);
        switch (enumIndex)
        {
          case ExcelBordersFormatArrayIndex.LineStyle:
            target.LineStyle = ((int?) value);
            break;
          case ExcelBordersFormatArrayIndex.Weight:
            target.Weight = (int?) value;
            break;
          case ExcelBordersFormatArrayIndex.ColorIndex:
            // These casts unbox exactly: a boxed double in the ColorIndex slot or a boxed int in
            // the Color slot throws InvalidCastException, which the catch below logs at debug
            // level, leaving that field unset while later slots still parse.
            target.ColorIndex = (int) value;
            break;
          case ExcelBordersFormatArrayIndex.Color:
            target.Color = (double) value;
            break;
          case ExcelBordersFormatArrayIndex.DiagnalUp:
          case ExcelBordersFormatArrayIndex.DiagnalDown:
          case ExcelBordersFormatArrayIndex.EdgeTop:
          case ExcelBordersFormatArrayIndex.EdgeBottom:
          case ExcelBordersFormatArrayIndex.EdgeLeft:
          case ExcelBordersFormatArrayIndex.EdgeRight:
          case ExcelBordersFormatArrayIndex.InsideVertical:
          case ExcelBordersFormatArrayIndex.InsideHorizontal:
            ExcelBorderFormatCpp borderFormat = ExcelBorderFormatCpp.Parse(value);
            if (borderFormat == null)
            {
              // A border that fails to parse is left out of the dictionary rather than stored as
              // null.
              return;
            }
            target.Add(TranslateArrayIndexToBorderIndex(index), borderFormat);
            break;
        }
      }
      catch (Exception ex)
      {
        Logger.LogDebug($"Failed to parse value of type {value.GetType().Name} at index {index}", ex);
      }
    }

    private static XlBordersIndex TranslateArrayIndexToBorderIndex(int arrayIndex)
    {
      // Slot 4 (EdgeTop) maps to BorderIndexArray[2], which is xlEdgeTop; only the border cases in
      // ParseField call this.
      return BorderIndexArray[arrayIndex - 2];
    }

    private static int TranslateBorderArrayIndexToArrayIndex(int borderArrayIndex)
    {
      return borderArrayIndex + 2;
    }

    public System.Array ToVariantArray()
    {
      // Slots whose field is null stay null, because SetIArraySerializableValue skips null values.
      object[] ret = new object[SourceArrayLength];

      ret.SetIArraySerializableValue((int) ExcelBordersFormatArrayIndex.LineStyle, _lineStyle);
      ret.SetIArraySerializableValue((int) ExcelBordersFormatArrayIndex.Weight, _weight);

      for (int i = 0; i < BorderIndexArray.Length; i++)
      {
        // Each border is looked up by position, so every position in BorderIndexArray must be in
        // the dictionary; border formats become nested arrays.
        ret.SetIArraySerializableValue(TranslateBorderArrayIndexToArrayIndex(i),
                                                      this[BorderIndexArray[i]]);
      }

      ret.SetIArraySerializableValue((int) ExcelBordersFormatArrayIndex.ColorIndex, _colorIndex);
      ret.SetIArraySerializableValue((int) ExcelBordersFormatArrayIndex.Color, _color);
      return ret;
    }

    public static void AssertAreEqual(IExcelBordersFormat actual, IExcelBordersFormat expected)
    {
      // Both null is OK
      if (actual == null && expected == null)
      {
        return;
      }
      actual.LineStyle.AssertNullableEqual(expected.LineStyle);
      actual.Weight.AssertNullableEqual(expected.Weight);
      actual.Color.AssertNullableEqual(expected.Color);
      actual.ColorIndex.AssertNullableEqual(expected.ColorIndex);

      foreach (var borderIndex in BorderIndexArray)
      {
        var actualBorderFormat = actual[borderIndex];
        var expectedBorderFormat = expected[borderIndex];
       ExcelBorderFormatCpp.AssertAreEqual(actualBorderFormat, expectedBorderFormat);
      }
    }
  }
}
