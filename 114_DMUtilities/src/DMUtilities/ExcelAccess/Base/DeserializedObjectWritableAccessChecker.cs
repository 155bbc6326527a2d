/*
 * Tracks a one-way flag: once MarkAsDeserialized has run, every CheckWritableAccess call logs an
 * error and throws InvalidOperationException, so setters that call it reject writes; nothing
 * resets the flag.
 */
using System;
using EvtaTra.Utilities;

namespace DMUtilities.ExcelAccess.Base
{
  public class DeserializedObjectWritableAccessChecker
  {
    private bool _isDeserialized;

    public void MarkAsDeserialized()
    {
      _isDeserialized = true;
    }

    public void CheckWritableAccess()
    {
      if (_isDeserialized)
      {
        Logger.LogError("Cannot set a value to a property after the object has been deserialized from array.",
                        null);
        throw new InvalidOperationException(
          "Cannot set a value to a property after the object has been deserialized from array.");
      }
    }
  }
}
