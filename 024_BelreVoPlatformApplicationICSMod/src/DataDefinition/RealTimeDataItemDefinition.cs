/*
 * Immutable description of one real-time field name paired with a BinStrategy, serialized through
 * its private fields. The strategy is written by EnumTypeDescriptionJsonConverter. Changes go
 * through With, and equality compares the name and the strategy.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
  // Do not reorder JSON attributes in the comparison operator

  [JsonObject(MemberSerialization = MemberSerialization.OptIn)]
  public sealed class RealTimeDataItemDefinition : IEquatable<RealTimeDataItemDefinition>
  {
        [JsonPropertyAttribute("RealTimeField")]
        private readonly string _realTimeField;

        [JsonPropertyAttribute("BinStrategy")]
        [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<BinStrategy>))]
        private readonly BinStrategy _binStrategy;

        [JsonConstructor]
        public RealTimeDataItemDefinition(string realTimeField, BinStrategy binStrategy = BinStrategy.Last)
        {
            Contract.Requires(realTimeField != null);

            _realTimeField = realTimeField;
            _binStrategy = binStrategy;
        }

        public string RealTimeField
        {
            get { return _realTimeField; }
        }

        public BinStrategy BinStrategy
        {
            get { return _binStrategy; }
        }

    /// <summary>
    /// Only the name is checked and any BinStrategy is accepted. An empty name, as in Empty, makes
    /// the definition invalid.
    /// </summary>
    public bool IsValid
    {
      get { return !string.IsNullOrEmpty(RealTimeField); }
    }

    /// <summary>
    /// The strategy is nullable so that null keeps the current one. Any real value, Last included,
    /// replaces it.
    /// </summary>
    public RealTimeDataItemDefinition With(string realTimeField = null, BinStrategy? binStrategy = null)
    {
      return new RealTimeDataItemDefinition(realTimeField ?? RealTimeField, binStrategy ?? BinStrategy);
    }

    private static RealTimeDataItemDefinition _empty = new RealTimeDataItemDefinition(string.Empty, BinStrategy.Last);

    public static RealTimeDataItemDefinition Empty
    {
      get { return _empty; }
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as RealTimeDataItemDefinition);
    }

    public bool Equals(RealTimeDataItemDefinition other)
    {
      if (other == null)
      {
        return false;
      }

      return
        RealTimeField == other.RealTimeField
        && BinStrategy == other.BinStrategy;
    }

    public override int GetHashCode()
    {
      // The field and strategy hashes are XORed directly, which keeps equal definitions at equal
      // hashes.
      return RealTimeField.GetHashCode() ^ BinStrategy.GetHashCode();
    }

    public static bool operator ==(RealTimeDataItemDefinition lhs, RealTimeDataItemDefinition rhs)
    {
      return object.Equals(lhs, rhs);
    }

    public static bool operator !=(RealTimeDataItemDefinition lhs, RealTimeDataItemDefinition rhs)
    {
      return !object.Equals(lhs, rhs);
    }

    }
}
