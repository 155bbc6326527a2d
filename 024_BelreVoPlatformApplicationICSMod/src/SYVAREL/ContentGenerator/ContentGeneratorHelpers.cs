using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
  internal static class ContentGeneratorHelpers
  {
    /// <summary>
    /// Keys may not repeat, because Dictionary.Add throws on a duplicate. Each item needs exactly
    /// one '='; "a=b|c" or "a=b=c" throws with the given message. An empty expression yields one
    /// empty item and so also throws.
    /// </summary>
    public static Dictionary<string, string> ParseKeyValuePairs(string expression, string errorMessage)
    {
      Contract.Requires(expression != null, "expression != null");
      Contract.Requires(!String.IsNullOrWhiteSpace(errorMessage), "!string.IsNullOrWhiteSpace(errorMessage)");

      var atts = new Dictionary<string, string>();
      foreach (var att in ParseList(expression))
      {
        var record = att.Split('=').ToList();
        if (record.Count == 2)
        {
          atts.Add(record[0], record[1]);
        }
        else
        {
          throw new ArgumentException(errorMessage);
        }
      }
      return atts;
    }

    public static IList<string> ParseList(string expression)
    {
      Contract.Requires(expression != null, "expression != null");

      var list = expression.Split('|');
      return list;
    }

    /// this conversion between FDT time values and the C# time values is in lieu of genericizing the framework to accept a time-span-based system
    /// FDT Time Format : 02y   FDT Meaning : 2 years ago
    /// FDT Time Format : 06m   FDT Meaning : 6 months ago
    /// FDT Time Format : 100d   FDT Meaning : 100 days ago
    /// C# Time Format : 0/0/02
    /// C# Time Format : 06/0/0
    /// C# Time Format : 0/100/0
    public static string SyvarelConvertTime(string dates)
    {
      var result = dates;
      var val = dates.Substring(0, dates.Length - 1);
      if (dates.EndsWith("y"))
      {
        result = "0/0/" + val;
      }
      else if (dates.EndsWith("m"))
      {
        result = val + "/0/0";
      }
      else if (dates.EndsWith("d"))
      {
        result = new StringBuilder("0/").Append(val).Append("/0").ToString();
      }
      return result;
    }

    public static bool TryExtractBooleanProperty(IApplicationState state, string key, out bool val)
    {
      val = false;

      string boolString;
      if (!state.Read(key, out boolString))
      {
        return false;
      }

      // A present but unparsable value returns false, with val left false.
      return Boolean.TryParse(boolString, out val);
    }

    public static bool TryExtractIntegerProperty(IApplicationState state, string key, out int val)
    {
      val = NA.NAFromT<int>();
      string intString;
      if (!state.Read(key, out intString))
      {
        return false;
      }
      val = NaConvert.Convert<int>(intString);

      // Success means the converted value is not NA, so an unconvertible string returns false.
      return val != NA.Val;
    }
  }
}
