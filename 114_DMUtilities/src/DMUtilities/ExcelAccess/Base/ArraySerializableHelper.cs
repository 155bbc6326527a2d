/*
 * Writes values into slots of a serialization array, flattening nested serializable objects, and
 * converts an integer slot index into a member of a given enum, wrapping conversion failures in an
 * ArgumentException that names the caller's type.
 */
using System;

namespace DMUtilities.ExcelAccess.Base
{
  public static class ArraySerializableHelper
  {
    public static void SetIArraySerializableValue(this Array target, int index, object value)
    {
      // Do not touch the default value in the target array is value is null.
      if (value == null)
      {
        return;
      }

      // A nested serializable object is stored as its own array, so one slot can hold a whole
      // nested array.
      if (value is IArraySerializable)
      {
        target.SetValue((value as IArraySerializable).ToVariantArray(), index);
      }
      else
      {
        target.SetValue(value, index);
      }
    }

    public static T ParsePropertyEnumIndex<T>(int index, object caller)
    {
      try
      {
        return (T) Enum.ToObject(typeof(T), index);
      }
      catch (Exception ex)
      {
        throw new ArgumentException(string.Format("{0} doesn't contain a property with index: {1}",
                                                  caller.GetType().Name, index), ex);
      }
    }
  }
}
