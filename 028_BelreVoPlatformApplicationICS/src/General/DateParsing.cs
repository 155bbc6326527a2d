namespace BelreVo.Platform.Application.ICS.General
{
  using ICS.Core;
  using System;
  using System.Collections.Concurrent;
  using System.Collections.Generic;
  using System.Diagnostics.Contracts;

  /// <summary>
  /// Extension class that handles initialization of context relative enums.
  /// </summary>
  public static class ContextRelativeDateEnumExtentions
  {
    #region CustomDateStrings
    /// <summary>
    /// Entries are never removed; each value is resolved by reflection once and then served from
    /// the cache.
    /// </summary>
    private static readonly IDictionary<ContextRelativeDateEnum, DateType> DateTypeCache = new ConcurrentDictionary<ContextRelativeDateEnum, DateType>();
    private static readonly IDictionary<ContextRelativeDateEnum, String> FqlExpressionCache = new ConcurrentDictionary<ContextRelativeDateEnum, String>();

    /// <summary>
    /// Finds the mapped DateType for the given value.
    /// </summary>
    /// <param name="e">The enum to retrieve the date type from.</param>
    /// <returns>The DateType fr the given value</returns>
    public static DateType GetDateType(this ContextRelativeDateEnum e) {
      DateType dt;
      if (!DateTypeCache.TryGetValue(e, out dt)) {
        // Throws a null reference if the member lacks DateTypeAttribute, assuming GetAttribute
        // returns null when it is absent.
        DateTypeCache[e] = dt = e.GetAttribute<DateTypeAttribute>().Type;
      }

      return dt;
    }

    /// <summary>
    /// Finds the mapped FQLExpression for the given ContextRelativeDateEnum
    /// </summary>
    /// <param name="e">The expression to search for</param>
    /// <returns>True if the FQLExpression for this enum could be found</returns>
    public static bool IsFQLCompatible(this ContextRelativeDateEnum e) {
      String s;
      // A missing attribute is not cached, so such values are looked up by reflection on every
      // call.
      if (!FqlExpressionCache.TryGetValue(e, out s)) {
        FqlExpression fqlExpr = e.GetAttribute<FqlExpression>();
        if (fqlExpr == null) {
          return false;
        }

        FqlExpressionCache[e] = fqlExpr.FQLCode;
        return true;
      }

      // A cached entry is a non-null code unless FQLCode itself was null, in which case this
      // returns false after the first call returned true.
      return s != null;
    }

    /// <summary>
    /// Finds the mapped FQLExpression for the given ContextRelativeDateEnum, throwing an
    /// exception if none was found.
    /// </summary>
    /// <param name="e">The expression to search for</param>
    /// <returns>The FQLExpression corresponding to this enum value</returns>
    public static string GetFQLExpression(this ContextRelativeDateEnum e) {
      // The compatibility check fills the cache, so the lookup below normally hits it.
      if (!IsFQLCompatible(e)) {
        throw new InvalidOperationException("Cannot get FQL expression for FQL incompatible ContextRelativeDateEnum");
      }
      
      String s;
      if (!FqlExpressionCache.TryGetValue(e, out s)) {
        FqlExpressionCache[e] = s = e.GetAttribute<FqlExpression>().FQLCode;
      }

      return s;
    }

    /// <summary>
    /// Translates a context relative enum to an equivalent <see cref="Period"/> in cases where it exists.
    /// </summary>
    /// <param name="e">The enum to translate</param>
    /// <returns>The associated Period</returns>
    public static Period GetEquivalentPeriod(this ContextRelativeDateEnum e) {
      // Members without EquivalentPeriod, such as TwoDaysAgo, give Period.Custom.
      var retVal = Period.Custom;
      e.TryGetEquivalentPeriod(out retVal);
      return retVal;
    }

    #endregion
  }
}
