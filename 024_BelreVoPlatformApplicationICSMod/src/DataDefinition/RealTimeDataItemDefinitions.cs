using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
  // Do not reorder JSON attributes in the comparison operator

  [JsonObject(MemberSerialization = MemberSerialization.OptIn)]
  public sealed class RealTimeDataItemDefinitions : System.IEquatable<RealTimeDataItemDefinitions>
  {
    [JsonPropertyAttribute("X")]
    public readonly RealTimeDataItemDefinition X;

    [JsonPropertyAttribute("Y")]
    public readonly RealTimeDataItemDefinition Y;

    [JsonConstructor]
    public RealTimeDataItemDefinitions(RealTimeDataItemDefinition x, RealTimeDataItemDefinition y)
    {
      Contract.Requires(x != null);
      Contract.Requires(y != null);
      X = x;
      Y = y;
    }

    public RealTimeDataItemDefinitions With(RealTimeDataItemDefinition x = null, RealTimeDataItemDefinition y = null)
    {
      return new RealTimeDataItemDefinitions(x ?? X, y ?? Y);
    }

    /// <summary>
    /// Both axes get BinStrategy.Default.
    /// </summary>
    public RealTimeDataItemDefinitions(string xfield, string yfield)
      : this(new RealTimeDataItemDefinition(xfield, BinStrategy.Last), new RealTimeDataItemDefinition(yfield, BinStrategy.Last))
    { }

        public bool IsValid
        {
            get { return X.IsValid && Y.IsValid; }
        }
    /// <summary>
    /// Empty fields make IsValid false for both axes.
    /// </summary>
    private static RealTimeDataItemDefinitions _empty = new RealTimeDataItemDefinitions(string.Empty, string.Empty);

    public static RealTimeDataItemDefinitions Empty
    {
      get { return _empty; }
    }
    
    /// <summary>
    /// Determines whether the specified <see cref="System.Object"/> is equal to this instance.
    /// </summary>
    /// <param name="obj">The <see cref="System.Object"/> to compare with this instance.</param>
    /// <returns>
    /// <c>true</c> if the specified <see cref="System.Object"/> is equal to this instance; otherwise, <c>false</c>.
    /// </returns>
    public override bool Equals(object obj)
    {
      return this.Equals(obj as RealTimeDataItemDefinitions);
    }

    /// <summary>
    /// Determines whether the specified <see cref="RealTimeDataItemDefinitions"/> is equal to this instance.
    /// </summary>
    /// <param name="other">The <see cref="RealTimeDataItemDefinitions"/> to compare with this instance.</param>
    /// <returns>
    /// <c>true</c> if the specified <see cref="RealTimeDataItemDefinitions"/> is equal to this instance; otherwise, <c>false</c>.
    /// </returns>
    public bool Equals(RealTimeDataItemDefinitions other)
    {
      if (other == null)
        return false;

      return this.X == other.X && this.Y == other.Y;
    }

    /// <summary>
    /// Returns a hash code for this instance.
    /// </summary>
    public override int GetHashCode()
    {
      // The factor 17 makes the hash depend on order, so an X/Y swap usually hashes differently.
      return X.GetHashCode()*17 ^ Y.GetHashCode();
    }

    /// <summary>
    /// Implements the operator ==.
    /// </summary>
    /// <param name="lhs">The LHS.</param>
    /// <param name="rhs">The RHS.</param>
    /// <returns>The result of the operator.</returns>
    public static bool operator ==(RealTimeDataItemDefinitions lhs, RealTimeDataItemDefinitions rhs)
    {
      return object.Equals(lhs, rhs);
    }

    /// <summary>
    /// Implements the operator !=.
    /// </summary>
    /// <param name="lhs">The LHS.</param>
    /// <param name="rhs">The RHS.</param>
    /// <returns>The result of the operator.</returns>
    public static bool operator !=(RealTimeDataItemDefinitions lhs, RealTimeDataItemDefinitions rhs)
    {
      return !object.Equals(lhs, rhs);
    }

    public static ISet<IntradayFieldInfo> GetIntradayFieldInfo(RealTimeDataItemDefinitions defs)
    {
      // A real-time-only definition has no separate time-sales field, so the real-time field fills
      // both slots.
      var intradayXField = new IntradayFieldInfo(defs.X.RealTimeField, defs.X.RealTimeField, defs.X.BinStrategy);
      var intradayYField = new IntradayFieldInfo(defs.Y.RealTimeField, defs.Y.RealTimeField, defs.Y.BinStrategy);

      // When the X and Y infos are equal, the set collapses them into a single entry.
      return new HashSet<IntradayFieldInfo>() { intradayXField, intradayYField };
    }
  }
}
