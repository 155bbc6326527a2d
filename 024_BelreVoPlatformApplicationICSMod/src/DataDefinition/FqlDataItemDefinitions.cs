using System;
using System.Diagnostics.Contracts;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
  /// <summary>
  /// Defines a pair of x and y FQL that can be fetched to form an economic data chart
  /// </summary>
  // N.B. CacheTime has been moved to the individual FqlDataItemDefinition to allow varying cache times by dimension
  // Do not reorder JSON attributes in the comparison operator
  [JsonObject(MemberSerialization = MemberSerialization.OptIn)]
  public sealed class FqlDataItemDefinitions : IEquatable<FqlDataItemDefinitions>
  {
    /// <summary>
    /// Both axes use the ";" definition, which IsValid rejects.
    /// </summary>
    public static readonly FqlDataItemDefinitions NoopFqlDataItemDefinitions =
        new FqlDataItemDefinitions(FqlDataItemDefinition.NoopFqlDataItemDefinition,
                                   FqlDataItemDefinition.NoopFqlDataItemDefinition);

    /// <summary>
    /// TimeSpan.MaxValue on each axis acts as a cache lifetime that never expires.
    /// </summary>
    private static FqlDataItemDefinitions _empty = new FqlDataItemDefinitions(string.Empty, string.Empty, TimeSpan.MaxValue);

    /// <summary>
    /// Definition of Fql used to fetch item of X axis 
    /// </summary> 
    [JsonPropertyAttribute("X")]
    public readonly FqlDataItemDefinition X;

    /// <summary>
    /// Definition of Fql used to fetch item of Y axis  
    /// </summary> 
    [JsonPropertyAttribute("Y")]
    public readonly FqlDataItemDefinition Y;

    /// <summary>
    /// Time in which the fetched data will be valid. The cache will be removed after this time.
    /// N.B. we use a TimeSpan instead of an absolute DateTime so changes to system clock time do not
    /// cause premature cache invalidation.
    /// </summary>
    [Obsolete("Use the dimension's cache time instead")]
    public TimeSpan CacheTime
    {
      // Only the Y lifetime is reported; a different X lifetime is ignored here.
      get { return Y.CacheTime; }
    }

        [JsonConstructor]
    public FqlDataItemDefinitions(FqlDataItemDefinition x, FqlDataItemDefinition y)
    {
      Contract.Requires(x != null);
      Contract.Requires(y != null);
      X = x;
      Y = y;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="FqlDataItemDefinitions"/> class.
    /// </summary>
    /// <param name="x">The x.</param>
    /// <param name="y">The y.</param>
    /// <param name="cacheTime">The cache time.</param>
    [Obsolete("Specify the cache time on each dimension")]
    public FqlDataItemDefinitions(FqlDataItemDefinition x, FqlDataItemDefinition y, TimeSpan cacheTime)
    {
      Contract.Requires(x != null);
      Contract.Requires(y != null);
      // Rebuilds each axis with the given cache time, dropping the cache time x and y already
      // carried.
      X = new FqlDataItemDefinition(x.FqlCode, cacheTime);
      Y = new FqlDataItemDefinition(y.FqlCode, cacheTime);
    }

    public FqlDataItemDefinitions(string xFql, string yFql, TimeSpan cacheTime)
      : this(new FqlDataItemDefinition(xFql, cacheTime), new FqlDataItemDefinition(yFql, cacheTime))
    {}
    
    /// <summary>
    /// Gets a value indicating whether definition is valid.
    /// </summary>
    /// <value>
    /// 	<c>true</c> if this instance is valid; otherwise, <c>false</c>.
    /// </value>
    public bool IsValid
    {
      get { return X.IsValid && Y.IsValid; }
    }

    public static FqlDataItemDefinitions Empty
    {
      get { return _empty; }
    }

    /// <summary>
    /// Determines whether the specified <see cref="System.Object"/> is equal to this instance.
    /// </summary>
    /// <param name="obj">The <see cref="System.Object"/> to compare with this instance.</param>
    /// <returns>
    /// 	<c>true</c> if the specified <see cref="System.Object"/> is equal to this instance; otherwise, <c>false</c>.
    /// </returns>
    public override bool Equals(object obj)
    {
      return this.Equals(obj as FqlDataItemDefinitions);
    }

    /// <summary>
    /// Determines whether the specified <see cref="FqlDataItemDefinitions"/> is equal to this instance.
    /// </summary>
    /// <param name="other">The <see cref="FqlDataItemDefinitions"/> to compare with this instance.</param>
    /// <returns>
    /// 	<c>true</c> if the specified <see cref="FqlDataItemDefinitions"/> is equal to this instance; otherwise, <c>false</c>.
    /// </returns>
    public bool Equals(FqlDataItemDefinitions other)
    {
      if (other == null)
        return false;

      // Uses operator == on the items, which compares them by value through object.Equals.
      return X == other.X && Y == other.Y;
    }

    /// <summary>
    /// Returns a hash code for this instance.
    /// </summary>
    public override int GetHashCode()
    {
      // Multiplying X by 17 before the XOR makes the hash depend on order, so swapping X and Y
      // usually gives a different hash.
      return X.GetHashCode()*17 ^ Y.GetHashCode();
    }

    /// <summary>
    /// Implements the operator ==.
    /// </summary>
    /// <param name="lhs">The LHS.</param>
    /// <param name="rhs">The RHS.</param>
    /// <returns>The result of the operator.</returns>
    public static bool operator ==(FqlDataItemDefinitions lhs, FqlDataItemDefinitions rhs)
    {
      return object.Equals(lhs, rhs);
    }

    /// <summary>
    /// Implements the operator !=.
    /// </summary>
    /// <param name="lhs">The LHS.</param>
    /// <param name="rhs">The RHS.</param>
    /// <returns>The result of the operator.</returns>
    public static bool operator !=(FqlDataItemDefinitions lhs, FqlDataItemDefinitions rhs)
    {
      return !object.Equals(lhs, rhs);
    }

    public FqlDataItemDefinitions With(FqlDataItemDefinition x = null, FqlDataItemDefinition y = null)
    {
      // A null argument keeps the existing axis, so With cannot set an axis to null.
      return new FqlDataItemDefinitions(x ?? X, y ?? Y);
    }
  }

  /// <summary>
  /// Ancestor item for FqlDataItems
  /// </summary>
  // Do not reorder JSON attributes in the comparison operator
  [JsonObject(MemberSerialization = MemberSerialization.OptIn)]
  public sealed class FqlDataItemDefinition : IEquatable<FqlDataItemDefinition>
  {
    /// <summary>
    /// ";" is one of the markers IsValid rejects, and the single-argument constructor gives it a
    /// TimeSpan.MaxValue cache time.
    /// </summary>
    public static readonly FqlDataItemDefinition NoopFqlDataItemDefinition =
        new FqlDataItemDefinition(";");

    [JsonPropertyAttribute("FqlCode")]
    readonly string _fqlCode;
    [JsonPropertyAttribute("CacheTime")]
    readonly TimeSpan _cacheTime;

    /// <summary>
    /// FQL used to fetch data
    /// </summary>
    public string FqlCode
    {
      get { return _fqlCode; }
    }

    /// <summary>
    /// How long the fetched data will remain valid in the cache
    /// </summary>
    public TimeSpan CacheTime
    {
      get { return _cacheTime; }
    }

    /// <summary>
    /// Gets a value indicating whether definition is valid.
    /// </summary>
    /// <value>
    /// 	<c>true</c> if this instance is valid; otherwise, <c>false</c>.
    /// </value>
    public bool IsValid
    {
      get
      {
        // Empty code, code containing "<NOOP>", and exactly ";" all count as no query.
        return !string.IsNullOrEmpty(_fqlCode) && !_fqlCode.Contains("<NOOP>") && _fqlCode != ";";
      }
    }

    [JsonConstructor]
    public FqlDataItemDefinition(string fqlcode, TimeSpan cacheTime)
    {
      Contract.Requires(fqlcode != null);

      _fqlCode = fqlcode;
      _cacheTime = cacheTime;
    }

    [Obsolete("Specify the cache time")]
    public FqlDataItemDefinition(string fqlcode) : this(fqlcode, TimeSpan.MaxValue)
    {
    }

    /// <summary>
    /// Determines whether the specified <see cref="System.Object"/> is equal to this instance.
    /// </summary>
    /// <param name="obj">The <see cref="System.Object"/> to compare with this instance.</param>
    /// <returns>
    /// 	<c>true</c> if the specified <see cref="System.Object"/> is equal to this instance; otherwise, <c>false</c>.
    /// </returns>
    public override bool Equals(object obj)
    {
      return this.Equals(obj as FqlDataItemDefinition);
    }

    /// <summary>
    /// Determines whether the specified <see cref="FqlDataItemDefinition"/> is equal to this instance.
    /// </summary>
    /// <param name="other">The <see cref="FqlDataItemDefinition"/> to compare with this instance.</param>
    /// <returns>
    /// 	<c>true</c> if the specified <see cref="FqlDataItemDefinition"/> is equal to this instance; otherwise, <c>false</c>.
    /// </returns>
    public bool Equals(FqlDataItemDefinition other)
    {
      if (other == null)
        return false;

      // Cache time takes part in equality, so the same FQL with a different lifetime counts as a
      // change.
      return this.FqlCode == other.FqlCode &&
        this.CacheTime == other.CacheTime;
    }

    /// <summary>
    /// Returns a hash code for this instance.
    /// </summary>
    public override int GetHashCode()
    {
      return this.FqlCode.GetHashCode()*17 ^ this.CacheTime.GetHashCode();
    }

    /// <summary>
    /// Implements the operator ==.
    /// </summary>
    /// <param name="lhs">The LHS.</param>
    /// <param name="rhs">The RHS.</param>
    /// <returns>The result of the operator.</returns>
    public static bool operator ==(FqlDataItemDefinition lhs, FqlDataItemDefinition rhs)
    {
      return object.Equals(lhs, rhs);
    }

    /// <summary>
    /// Implements the operator !=.
    /// </summary>
    /// <param name="lhs">The LHS.</param>
    /// <param name="rhs">The RHS.</param>
    /// <returns>The result of the operator.</returns>
    public static bool operator !=(FqlDataItemDefinition lhs, FqlDataItemDefinition rhs)
    {
      return !object.Equals(lhs, rhs);
    }

    public FqlDataItemDefinition With(string fqlcode = null, TimeSpan? cacheTime = null)
    {
      // TimeSpan? allows a cache time to be passed or left out; when it is null the current one is
      // kept.
      return new FqlDataItemDefinition(fqlcode ?? FqlCode, cacheTime ?? CacheTime);
    }
  }
}
