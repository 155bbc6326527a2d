/*
 * Immutable pair of IntradayDataItemDefinition values for a chart's X and Y axes, with value
 * equality built from the two per-axis definitions. GetIntradayFieldInfo flattens the pair into
 * IntradayFieldInfo values, one per axis.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
  // Do not reorder JSON attributes in the comparison operator

  [JsonObject(MemberSerialization = MemberSerialization.OptIn)]
  public sealed class IntradayDataItemDefinitions : IEquatable<IntradayDataItemDefinitions>
  {
    [JsonPropertyAttribute("X")]
    public readonly IntradayDataItemDefinition X;

    [JsonPropertyAttribute("Y")]
    public readonly IntradayDataItemDefinition Y;

    [JsonConstructor]
    public IntradayDataItemDefinitions(IntradayDataItemDefinition x, IntradayDataItemDefinition y)
    {
      Contract.Requires(x != null);
      Contract.Requires(y != null);
      X = x;
      Y = y;
    }

    /// <summary>
    /// A null argument keeps the current axis; each supplied axis replaces it in a new instance.
    /// </summary>
    public IntradayDataItemDefinitions With(IntradayDataItemDefinition x = null, IntradayDataItemDefinition y = null)
    {
      return new IntradayDataItemDefinitions(x ?? X, y ?? Y);
    }

    /// <summary>
    /// Valid only when both axes are valid. Empty fails because its real-time field names are
    /// empty.
    /// </summary>
    public bool IsValid
    {
      get { return X.IsValid && Y.IsValid; }
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as IntradayDataItemDefinitions);
    }

    public bool Equals(IntradayDataItemDefinitions other)
    {
      if (other == null)
      {
        return false;
      }

      return
        X == other.X && Y == other.Y;
    }

    public override int GetHashCode()
    {
      return X.GetHashCode() * 17 ^ Y.GetHashCode();
    }

    public static bool operator ==(IntradayDataItemDefinitions lhs, IntradayDataItemDefinitions rhs)
    {
      return object.Equals(lhs, rhs);
    }

    public static bool operator !=(IntradayDataItemDefinitions lhs, IntradayDataItemDefinitions rhs)
    {
      return !object.Equals(lhs, rhs);
    }

    /// <summary>
    /// Both axes reference the single IntradayDataItemDefinition.Empty instance.
    /// </summary>
    private static readonly IntradayDataItemDefinitions _empty = new IntradayDataItemDefinitions(
            IntradayDataItemDefinition.Empty,
            IntradayDataItemDefinition.Empty);

    public static IntradayDataItemDefinitions Empty
    {
      get { return _empty; }
    }

        // N.B. this has to go somewhere ...
        public static ISet<IntradayFieldInfo> GetIntradayFieldInfo(IntradayDataItemDefinitions defs)
        {
            // Each axis passes its real-time field, its time-and-sales field and its real-time bin
            // strategy, in that order.
            var intradayXField = new IntradayFieldInfo(defs.X.RealTimeDataItem.RealTimeField, defs.X.TimeSalesDataItem.TimeSalesField, defs.X.RealTimeDataItem.BinStrategy);
            var intradayYField = new IntradayFieldInfo(defs.Y.RealTimeDataItem.RealTimeField, defs.Y.TimeSalesDataItem.TimeSalesField, defs.Y.RealTimeDataItem.BinStrategy);

            // Because the result is a set, it holds one entry when IntradayFieldInfo treats the
            // two axis values as equal, for example when X and Y were built from the same field
            // names.
            return new HashSet<IntradayFieldInfo>() { intradayXField, intradayYField };
        }
    }
}
