/*
 * Holds the format of a single Excel border as four untyped values, each bound to a fixed slot of
 * a serialization array by the enum and the attributes. Parse builds an instance from an array
 * through the base class's FromVariantArray, which reaches the fields by index through
 * SetPropertyValue, and GetPropertyValue serves reads by the same indices. Each setter first
 * consults the access checker, so writes are refused once that checker has been marked as
 * deserialized. AssertAreEqual compares two borders field by field.
 */
using EvtaTra.Utilities.ExtensionMethods;
using DMUtilities.ExcelAccess.Base;

namespace DMUtilities.ExcelAccess.ExcelCpp
{
  public class ExcelBorderFormatCpp : ArraySerializableBase, IExcelBorderFormat
  {
    /// <summary>
    /// Slot positions in the serialization array; these values must agree with the attributes on
    /// the properties and with the switches below.
    /// </summary>
    public enum ExcelBorderFormatArrayIndex
    {
      ColorIndex = 0,
      LineStyle = 1,
      Weight = 2,
      Color = 3
    }

    [ArraySerializeIndex((int) ExcelBorderFormatArrayIndex.ColorIndex)]
    public object ColorIndex
    {
      get { return this._colorIndex; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _colorIndex = value;
      }
    }

    [ArraySerializeIndex((int) ExcelBorderFormatArrayIndex.LineStyle)]
    public object LineStyle
    {
      get { return this._lineStyle; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _lineStyle = value;
      }
    }

    [ArraySerializeIndex((int) ExcelBorderFormatArrayIndex.Weight)]
    public object Weight
    {
      get { return this._weight; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _weight = value;
      }
    }

    [ArraySerializeIndex((int) ExcelBorderFormatArrayIndex.Color)]
    public object Color
    {
      get { return this._color; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _color = value;
      }
    }

    private object _lineStyle;
    private object _weight;
    private object _color;
    private object _colorIndex;

    public static ExcelBorderFormatCpp Parse(object source)
    {
      var ret = new ExcelBorderFormatCpp();
      // A source that is not an array is passed on as null, and any failure reported by
      // FromVariantArray yields null rather than a partly filled object.
      if (!ret.FromVariantArray(source as System.Array))
      {
        return null;
      }
      return ret;
    }

    protected override object GetPropertyValue(int index)
    {
      var enumIndex = ParseEnumIndex<ExcelBorderFormatArrayIndex>(index);
      switch (enumIndex)
      {
        case ExcelBorderFormatArrayIndex.ColorIndex:
          return this.ColorIndex;
        case ExcelBorderFormatArrayIndex.LineStyle:
          return this.LineStyle;
        case ExcelBorderFormatArrayIndex.Weight:
          return this.Weight;
        case ExcelBorderFormatArrayIndex.Color:
          return this.Color;
        default:
          // An enum value outside the four listed members yields null.
          return null;
      }
    }

    protected override void SetPropertyValue(int index, object value)
    {
      var enumIndex = ParseEnumIndex<ExcelBorderFormatArrayIndex>(index);
      // With no default branch, an unmatched enum value matches no case and the value is dropped
      // without error.
      switch (enumIndex)
      {
        case ExcelBorderFormatArrayIndex.ColorIndex:
          this.ColorIndex = value;
          return;
        case ExcelBorderFormatArrayIndex.LineStyle:
          this.LineStyle = value;
          return;
        case ExcelBorderFormatArrayIndex.Weight:
          this.Weight = value;
          return;
        case ExcelBorderFormatArrayIndex.Color:
          this.Color = value;
          return;
      }
    }

    public static void AssertAreEqual(IExcelBorderFormat actual, IExcelBorderFormat expected)
    {
      // Both null is OK
      if (actual == null && expected == null)
      {
        return;
      }
      actual.Color.AssertNullableEqual(expected.Color);
      actual.ColorIndex.AssertNullableEqual(expected.ColorIndex);
      actual.LineStyle.AssertNullableEqual(expected.LineStyle);
      actual.Weight.AssertNullableEqual(expected.Weight);
    }
  }
}
