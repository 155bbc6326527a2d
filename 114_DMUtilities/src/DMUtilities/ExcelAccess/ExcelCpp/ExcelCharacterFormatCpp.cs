/*
 * Holds the format of one character, a font format and its text, bound to array slots 0 and 1. The
 * base class's FromVariantArray drives SetPropertyValue, which parses the nested font array
 * through ExcelFontFormatCpp.Parse and casts the text, while GetPropertyValue serves the same
 * slots for serialization. Parse returns null when the array cannot be read, and AssertAreEqual
 * compares text and then font.
 */
using System;
using DMUtilities.ExcelAccess.Base;
using EvtaTra.Utilities.ExtensionMethods;

namespace DMUtilities.ExcelAccess.ExcelCpp
{
  public class ExcelCharacterFormatCpp : ArraySerializableBase, IExcelCharacterFormat
  {
    public enum ExcelCharacterFormatArrayIndex
    {
      Font = 0,
      Text = 1
    }

    private IExcelFontFormat _font;

    private string _text;

    [ArraySerializeIndex((int) ExcelCharacterFormatArrayIndex.Font)]
    public IExcelFontFormat Font
    {
      get { return this._font; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _font = value;
      }
    }

    [ArraySerializeIndex((int) ExcelCharacterFormatArrayIndex.Text)]
    public string Text
    {
      get { return this._text; }
      set
      {
        AccessChecker.CheckWritableAccess();
        _text = value;
      }
    }

    public ExcelCharacterFormatCpp()
    {
      // Starts with a blank font format rather than null, so a new instance can be read and
      // compared even when its source held no font.
      Font = new ExcelFontFormatCpp();
    }

    protected override object GetPropertyValue(int index)
    {
      var enumIndex = ParseEnumIndex<ExcelCharacterFormatArrayIndex>(index);
      switch (enumIndex)
      {
        case ExcelCharacterFormatArrayIndex.Font:
          return Font;
        case ExcelCharacterFormatArrayIndex.Text:
          return Text;
        default:
          return null;
      }
    }

    protected override void SetPropertyValue(int index, object value)
    {
      var enumIndex = ParseEnumIndex<ExcelCharacterFormatArrayIndex>(index);
      switch (enumIndex)
      {
        case ExcelCharacterFormatArrayIndex.Font:
          Font = ExcelFontFormatCpp.Parse(value);
          break;
        case ExcelCharacterFormatArrayIndex.Text:
          // A value that is not a string throws InvalidCastException here.
          Text = (string) value;
          break;
        default:
          // Unlike the single border format, an unmatched index here throws instead of being
          // ignored.
          throw new ArgumentException($"{GetType().Name} doesn't contain a property with index: {index}");
      }
    }

    public static ExcelCharacterFormatCpp Parse(object source)
    {
      var arr = source as Array;
      var ret = new ExcelCharacterFormatCpp();
      if (!ret.FromVariantArray(arr))
      {
        return null;
      }
      return ret;
    }

    public static void AssertAreEqual(IExcelCharacterFormat a, IExcelCharacterFormat b)
    {
      // Both null is OK
      if (a == null && b == null)
      {
        return;
      }

      a.Text.AssertNullableEqual(b.Text);
      ExcelFontFormatCpp.AssertAreEqual(a.Font, b.Font);
    }
  }
}
