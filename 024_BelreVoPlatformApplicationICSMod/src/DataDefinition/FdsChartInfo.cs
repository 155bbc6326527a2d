/*
 * Immutable description of a chart's two axes. Each axis has a DataSourceLabelInfo and a
 * string-to-string attribute map, and Json.NET serializes them through the private fields. The
 * public constructor copies the attribute pairs, the private constructor is used when reading
 * JSON, and With builds a new instance for any change. Equality and hashing cover both labels and
 * both maps and ignore map order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
  // Do not reorder JSON attributes in the comparison operator

  [JsonObject(MemberSerialization.OptIn)]
  public sealed class FdsChartInfo : IEquatable<FdsChartInfo>
  {
    [JsonPropertyAttribute("XAttributes")]
    readonly IDictionary<string, string> _xAttributes;
    [JsonPropertyAttribute("YAttributes")]
    readonly IDictionary<string, string> _yAttributes;
    [JsonPropertyAttribute("XLabel")]
    readonly DataSourceLabelInfo _xLabel;
    [JsonPropertyAttribute("YLabel")]
    readonly DataSourceLabelInfo _yLabel;

    public DataSourceLabelInfo XLabel
    {
      get { return _xLabel; }
    }

    public DataSourceLabelInfo YLabel
    {
      get { return _yLabel; }
    }

    public FdsChartInfo(
              DataSourceLabelInfo xLabel,
              DataSourceLabelInfo yLabel,
              IEnumerable<KeyValuePair<string, string>> xAttributes,
              IEnumerable<KeyValuePair<string, string>> yAttributes)
    {
      _xLabel = xLabel;
      _yLabel = yLabel;

      // For backwards compatibility with reading existing models we must expose Dictionary types in
      // the JsonConstructor and cannot use IReadOnlyDictionary.

      _xAttributes = xAttributes.ToDictionary(tuple => tuple.Key, tuple => tuple.Value);
      // As on the line above, the pairs are copied into a new Dictionary, so later edits to the
      // caller's collection don't reach this instance. A repeated key throws ArgumentException,
      // and a null sequence throws ArgumentNullException.
      _yAttributes = yAttributes.ToDictionary(tuple => tuple.Key, tuple => tuple.Value);
    }

    [JsonConstructor]
    FdsChartInfo(
      DataSourceLabelInfo xLabel,
      DataSourceLabelInfo yLabel,
      IDictionary<string, string> xAttributes,
      IDictionary<string, string> yAttributes)
    {
      _xLabel = xLabel;
      _yLabel = yLabel;
      // The dictionaries are stored as passed, with no copy.
      _xAttributes = xAttributes;
      _yAttributes = yAttributes;
    }

    public string GetXAttribute(string attributeKey)
    {
      // Throws KeyNotFoundException when this axis has no such key.
      return _xAttributes[attributeKey];
    }

    public string GetYAttribute(string attributeKey)
    {
      return _yAttributes[attributeKey];
    }

    public IDictionary<string, string> GetAllXAttributes()
    {
      // Returns a copy, so callers can edit the result without changing this instance.
      return new Dictionary<string, string>(_xAttributes);
    }

    public IDictionary<string, string> GetAllYAttributes()
    {
      return new Dictionary<string, string>(_yAttributes);
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as FdsChartInfo);
    }

    /// <summary>
    /// Labels are compared with DataSourceLabelInfo's == operator. Each map is then checked by
    /// count and set difference. With equal counts, an empty Except result means every key/value
    /// pair appears in both maps. For example, {a:1,b:2} equals {b:2,a:1} but not {a:1,b:3}.
    /// </summary>
    public bool Equals(FdsChartInfo other)
    {
      if (other == null)
      {
        return false;
      }

      // N.B. Checking hash codes here is not reliable!

      return
        _xLabel == other._xLabel &&
        _yLabel == other._yLabel &&
        _xAttributes.Count == other._xAttributes.Count &&
        !_xAttributes.Except(other._xAttributes).Any() &&
        _yAttributes.Count == other._yAttributes.Count &&
        !_yAttributes.Except(other._yAttributes).Any();
    }

    public override int GetHashCode()
    {
      int hashCode = _xLabel.GetHashCode();
      hashCode = hashCode * 17 ^ _yLabel.GetHashCode();
      // XOR of the pair hashes doesn't depend on enumeration order, so maps that Equals treats as
      // equal hash alike.
      hashCode = _xAttributes.Aggregate(
                       hashCode * 17,
                       (h, kv) => h ^ kv.GetHashCode());
      hashCode = _yAttributes.Aggregate(
                          hashCode * 17,
                          (h, kv) => h ^ kv.GetHashCode());
      return hashCode;
    }

    public static bool operator ==(FdsChartInfo lhs, FdsChartInfo rhs)
    {
      return object.Equals(lhs, rhs);
    }

    public static bool operator !=(FdsChartInfo lhs, FdsChartInfo rhs)
    {
      return !object.Equals(lhs, rhs);
    }

    /// <summary>
    /// Its empty maps pass through the public constructor and are copied there.
    /// </summary>
    static readonly FdsChartInfo EmptyFdsChartInfo = new FdsChartInfo(
                DataSourceLabelInfo.Empty,
                DataSourceLabelInfo.Empty,
                new Dictionary<string, string>(),
                new Dictionary<string, string>());

    public static FdsChartInfo Empty
    {
      get { return EmptyFdsChartInfo; }
    }

    /// <summary>
    /// A null argument keeps the current value, so a label can't be reset to null this way. The
    /// attribute argument has type IEnumerable, so the public constructor is chosen and the
    /// attributes are always copied into the new instance.
    /// </summary>
    public FdsChartInfo With(
      DataSourceLabelInfo xLabel = null,
      DataSourceLabelInfo yLabel = null,
      IEnumerable<KeyValuePair<string, string>> xAttributes = null,
      IEnumerable<KeyValuePair<string, string>> yAttributes = null)
    {
      return new FdsChartInfo(
              xLabel ?? XLabel,
              yLabel ?? YLabel,
              xAttributes ?? _xAttributes,
              yAttributes ?? _yAttributes);
    }
  }
}
