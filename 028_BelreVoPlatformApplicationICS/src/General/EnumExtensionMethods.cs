namespace BelreVo.Platform.Application.ICS.General {
  using ICS.Core;

  using System;
  using System.Collections.Concurrent;
  using System.Collections.Generic;
  using System.Diagnostics.Contracts;

  /// <summary>
  /// Provides extension functions on common Enumeration types.
  /// </summary>
  public static class EnumExtensionMethods {
    /// <summary>
    /// Keyed by boxed enum value; Enum equality compares type and value, so members with the same
    /// number in different enums stay separate.
    /// </summary>
    private static readonly ConcurrentDictionary<Enum, String> TypeAliasCache = new ConcurrentDictionary<Enum, String>();
    private static readonly ConcurrentDictionary<Type, IDictionary<String, Enum>> TypeAliasToEnumCache = new ConcurrentDictionary<Type, IDictionary<String, Enum>>();

    /// <summary>
    /// Gets the <see cref="FqlExpression"/> attribute associated with an enumeration property.
    /// </summary>
    /// <param name="e">The enumeration</param>
    /// <returns>The FQL code corresponding to a specific enumeration value.</returns>
    public static String ToFqlValue(this Enum e) {
      // Throws when the value has no FqlExpression attribute, because index 0 does not exist.
      return ((FqlExpression)e.GetAttributes(typeof(FqlExpression))[0]).FQLCode;
    }

    /// <summary>
    /// Tries to retrieve the Enum corresponding to the given TypeAlias.
    /// </summary>
    /// <param name="tEnum">The type that Enum is of, in which typeAlias should be defined.</param>
    /// <param name="typeAlias">The TypeAlias to search for.</param>
    /// <param name="e">The corresponding Enum value, or null if none is defined.</param>
    /// <returns>True if an Enum corresponding to the alias could be found, and false otherwise.</returns>
    public static bool TryGetEnumFromTypeAlias(Type tEnum, String typeAlias, out Enum e) {
      Contract.Requires(!String.IsNullOrWhiteSpace(typeAlias));
      IDictionary<String, Enum> aliasToEnum;

      // Two threads may build the same map at once; TryAdd keeps the first one, and the other
      // thread still uses its own equal copy.
      if (!TypeAliasToEnumCache.TryGetValue(tEnum, out aliasToEnum)) {
        aliasToEnum = new Dictionary<String, Enum>();
        foreach (Enum val in Enum.GetValues(tEnum)) {
          string alias;
          if (val.TryGetTypeAlias(out alias)) {
            // A duplicate alias throws, and the map for that type is never cached, so every later
            // lookup throws again.
            if (aliasToEnum.ContainsKey(alias)) {
              
              throw new InvalidOperationException(String.Format("Enum type '{0}' contains more than one Enum with type alias '{1}'", tEnum, alias));
            }

            aliasToEnum[alias] = val;
          }
        }

        TypeAliasToEnumCache.TryAdd(tEnum, aliasToEnum);
      }

      return aliasToEnum.TryGetValue(typeAlias, out e);
    }

    /// <summary>
    /// Gets the TypeAlias corresponding to this Enum type.
    /// </summary>
    /// <param name="t">The subject enum type</param>
    /// <param name="typeAlias">The exact string representation of t</param>
    /// <returns>True if the value is accurately represented</returns>
    public static bool TryGetTypeAlias(this Enum t, out String typeAlias) {
      // Only values that have an alias are cached; a value without one is checked by reflection on
      // every call.
      if (!TypeAliasCache.TryGetValue(t, out typeAlias)) {
        var description = t.GetAttributes(typeof(TypeAliasAttribute));
        if (description == null || description.Count == 0) {
          return false;
        }

        // With AllowMultiple false, at most one attribute exists, so index 0 is the only one.
        TypeAliasCache[t] = typeAlias = ((TypeAliasAttribute)description[0]).Description;
      }

      return true;
    }

    /// <summary>
    /// Gets the Period defined by this Enum
    /// </summary>
    /// <param name="e">The enum type used to define a Period</param>
    /// <param name="period">The equivalent period, or Custom if none is defined.</param>
    /// <returns><c>true</c> if a literal period is accurately represented by the enum type.</returns>
    public static bool TryGetEquivalentPeriod(this Enum e, out Period period) {
      var attributes = e.GetAttributes(typeof(EquivalentPeriodAttribute));
      bool success = attributes != null && attributes.Count > 0;
      // The out value is always assigned, Custom on failure, so callers may use it without
      // checking the result.
      period = success
        ? ((EquivalentPeriodAttribute)attributes[0]).EquivalentPeriod
        : Period.Custom;

      return success;
    }

    /// <summary>
    /// Determines if a given enum is available given the current application configuration.
    /// </summary>
    /// <param name="e">The enumeration to test</param>
    /// <returns>True if the enum is available, false otherwise.</returns>
    public static bool IsFeatureAvailable(this Enum e) {
      var attributes = e.GetAttributes(typeof(FeatureUnavailableAttribute));
      return attributes == null || attributes.Count == 0;
    }

    /// <summary>
    /// Determines if a given optional enum is accessible given a set of environment variables.
    /// </summary>
    /// <param name="e">The enum to test</param>
    /// <param name="environmentVariables">A list of environment variables that may affect this enum, each paired
    /// with whether it is set.  A common example would be
    /// <c>IsAccessibleOption(IcsEnum.Value, new Pair&lt;Enum, bool&gt;(EnvironmentVariables.Premium, false));</c>
    /// which would test that the Value property is available to the user when Premium access is unavailable.</param>
    /// <returns>True if the enum is accessible, false otherwise.</returns>
    public static bool IsAccessibleOption(this Enum e, params Pair<Enum, bool>[] environmentVariables) {
      Contract.Requires(environmentVariables != null);

      var attributes = e.GetAttributes(typeof(Optional));
      // A value that is not marked Optional, or a call with no environment variables, is always
      // accessible.
      if (attributes == null || attributes.Count == 0 || environmentVariables.Length == 0) {
        return true;
      }

      bool retVal = true;
      // Only pairs whose First equals this enum value count, and the last matching pair decides;
      // with no match the result stays true.
      foreach (var ev in environmentVariables) {
        if (e.Equals(ev.First) && ev.Second) {
          retVal = true;
        } else if (e.Equals(ev.First) && !ev.Second) {
          retVal = false;
        }
      }

      return retVal;
    }

    /// <summary>
    /// Retrieves the model property name attached to an enum value.
    /// </summary>
    /// <param name="e">The enum to retrieve the property name from</param>
    /// <returns>The name of the model property</returns>
    public static String GetPropertyName(this Enum e) {
      var attributes = e.GetAttributes(typeof(ModelPropertyAttribute));
      return (attributes != null && attributes.Count > 0) ?
        ((ModelPropertyAttribute)attributes[0]).PropertyName :
        String.Empty;
    }

    /// <summary>
    /// Determines if a chart is backed by a 'price chart', such as a candlestick or bar chart.
    /// </summary>
    /// <param name="chartType">The type of the chart to check</param>
    /// <returns>True if the chart is indeed price-chart backed</returns>
    public static bool IsPriceChartBacked(this ChartType chartType) {
      // Any chart type not listed here, including ones added later, counts as not price-chart
      // backed.
      switch (chartType) {
        case ChartType.ECONOMIC_ANALYSIS:
        case ChartType.HISTORICAL:
        case ChartType.LEGACY_INTRADAY:
        case ChartType.PRICE:
        case ChartType.VALUATION:
          return true;
      }

      return false;
    }
  }
}
