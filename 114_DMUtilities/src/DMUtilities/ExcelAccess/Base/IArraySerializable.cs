/*
 * Declares one conversion: an implementer returns its contents as an untyped Array.
 */
using System;

namespace DMUtilities.ExcelAccess.Base
{
  internal interface IArraySerializable
  {
    Array ToVariantArray();
  }
}
