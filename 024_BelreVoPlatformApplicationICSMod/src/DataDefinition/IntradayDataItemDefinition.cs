/*
 * Immutable pairing of a time-and-sales definition with a real-time definition for one data item,
 * serialized through its two public readonly fields. Changes go through With, which returns a new
 * object. Equality and hashing compare both parts by value.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
  // Do not reorder JSON attributes in the comparison operator

  [JsonObject(MemberSerialization = MemberSerialization.OptIn)]
  public sealed class IntradayDataItemDefinition : IEquatable<IntradayDataItemDefinition>
  {
    /// <summary>
    /// Shared empty instance with empty field names; the real-time part uses BinStrategy.Last.
    /// </summary>
    private static readonly IntradayDataItemDefinition _empty = new IntradayDataItemDefinition(
            new TimeSalesDataItemDefinition(string.Empty),
            new RealTimeDataItemDefinition(string.Empty, BinStrategy.Last));

    [JsonPropertyAttribute("TimeSalesDataItem")]
        public readonly TimeSalesDataItemDefinition TimeSalesDataItem;

        [JsonPropertyAttribute("RealTimeDataItem")]
        public readonly RealTimeDataItemDefinition RealTimeDataItem;

        [JsonConstructor]
        public IntradayDataItemDefinition(TimeSalesDataItemDefinition timeSalesDataItem, RealTimeDataItemDefinition realTimeDataItem)
        {
            Contract.Requires(timeSalesDataItem != null);
            Contract.Requires(realTimeDataItem != null);

            TimeSalesDataItem = timeSalesDataItem;
            RealTimeDataItem = realTimeDataItem;
        }

    /// <summary>
    /// Shortcut that always gives the real-time part BinStrategy.Last.
    /// </summary>
    public IntradayDataItemDefinition(string tsField, string rtField)
      : this(new TimeSalesDataItemDefinition(tsField), new RealTimeDataItemDefinition(rtField, BinStrategy.Last))
    { }

    /// <summary>
    /// A null argument keeps the current part. For example, With(rt: newRt) keeps TimeSalesDataItem
    /// and replaces only the real-time part.
    /// </summary>
    public IntradayDataItemDefinition With(
      TimeSalesDataItemDefinition ts = null,
      RealTimeDataItemDefinition rt = null)
    {
      return new IntradayDataItemDefinition(ts ?? TimeSalesDataItem, rt ?? RealTimeDataItem);
    }

        /// <summary>
        /// True only when both parts are valid. The real-time part needs a non-empty field name, so
        /// Empty is never valid.
        /// </summary>
        public bool IsValid
        {
            get { return TimeSalesDataItem.IsValid && RealTimeDataItem.IsValid; }
        }

    public override bool Equals(object obj)
    {
      return Equals(obj as IntradayDataItemDefinition);
    }

    public bool Equals(IntradayDataItemDefinition other)
    {
      if (other == null)
      {
        return false;
      }

      return
        TimeSalesDataItem == other.TimeSalesDataItem 
        && RealTimeDataItem == other.RealTimeDataItem;
    }

    /// <summary>
    /// The parts are combined in the reverse order from Equals; equal parts still give equal
    /// hashes.
    /// </summary>
    public override int GetHashCode()
    {
      return RealTimeDataItem.GetHashCode()*17 ^ TimeSalesDataItem.GetHashCode();
    }

        public static bool operator ==(IntradayDataItemDefinition lhs, IntradayDataItemDefinition rhs)
        {
            return object.Equals(lhs, rhs);
        }

        public static bool operator !=(IntradayDataItemDefinition lhs, IntradayDataItemDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }

    public static IntradayDataItemDefinition Empty
    {
      get { return _empty; }
    }

    }
}
