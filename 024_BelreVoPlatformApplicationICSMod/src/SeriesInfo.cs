namespace BelreVo.Platform.Application.ICS.Model
{
  using System;
  using System.Collections.Generic;
  using System.Diagnostics.Contracts;
  using System.Linq;
  using ChartBasicObjects.Series;
  using Core;
  using Extensions.DateTimeExtensions;
  using General;
  using Utilities;

  /// <summary>
  /// Observable view over a series library behavior; the four flags are copied at construction and
  /// then change independently of the behavior.
  /// </summary>
  public class SeriesInfo : ObservableObject
  {
    internal SeriesBehavior Behavior
    {
      get
      {
        return _impl;
      }
    }

    private SeriesBehavior _impl;

    public const string IsComparablePropertyName = "IsComparable";
    public const string IsIndexablePropertyName = "IsIndexable";
    public const string IsRelablePropertyName = "IsRelable";
    public const string NeedsTickerPropertyName = "NeedsTicker";

    private readonly ObservableProperty<bool> _isIndexable;
    private readonly ObservableProperty<bool> _isComparable;
    private readonly ObservableProperty<bool> _isRelable;
    private readonly ObservableProperty<bool> _needsTicker;

    public bool IsIndexable
    {
      get { return _isIndexable.Value; }
      set { _isIndexable.Value = value; }
    }

    public bool IsComparable
    {
      get { return _isComparable.Value; }
      set { _isComparable.Value = value; }
    }

    public bool IsRelable
    {
      get { return _isRelable.Value; }
      set { _isRelable.Value = value; }
    }

    public bool NeedsTicker
    {
      get { return _needsTicker.Value; }
    }

    /// <summary>
    /// Flag values are read once from the behavior; later changes to the behavior are not reflected
    /// in these properties.
    /// </summary>
    public SeriesInfo(SeriesBehavior series)
    {
      _impl = series;
      _isIndexable = CreateProperty<bool>(IsIndexablePropertyName, _impl.CanBeIndexed);
      _isComparable = CreateProperty<bool>(IsComparablePropertyName, _impl.CanBeCompared);
      _isRelable = CreateProperty<bool>(IsRelablePropertyName, _impl.CanBeRelative);
      _needsTicker = CreateProperty<bool>(NeedsTickerPropertyName, _impl.NeedsTicker);
    }

    /// <summary>
    /// Copy constructor: the behavior is deep cloned, so setDivide and setArgs on the copy do not
    /// affect the source.
    /// </summary>
    public SeriesInfo(SeriesInfo si)
    {
      _isIndexable = CreateProperty(IsIndexablePropertyName, si.IsIndexable);
      _isComparable = CreateProperty(IsComparablePropertyName, si.IsComparable);
      _isRelable = CreateProperty(IsRelablePropertyName, si.IsRelable);
      _needsTicker = CreateProperty(NeedsTickerPropertyName, si.NeedsTicker);
      _impl = SeriesBehavior.DeepClone(si._impl);
    }

    public string getSeriesId()
    {
      return _impl.Id;
    }

    public string getFQLString()
    {
      return _impl.FqlExpression;
    }

    public string getLabelFQLString()
    {
      return _impl.LabelFqlExpression;
    }

    public string getShortName()
    {
      return _impl.Label;
    }

    public void setDivide(bool divide)
    {
      _impl.UseDivideRelativeCalcOverride = divide;
    }

    public bool getDivide()
    {
      return _impl.UseDivideRelativeCalcOverride;
    }

    public TimeSpan getCacheTime()
    {
      return _impl.CacheDuration;
    }

    public FrequencySetting getDefaultFrequency()
    {
      return FrequencySetting.GetOrCreate(_impl.DefaultFrequency);
    }

    public AxisGroup AxisGroup
    {
      get
      {
        // A null or empty axis group name maps to AxisGroup.None; otherwise a new AxisGroup is
        // created on every read.
        if (string.IsNullOrEmpty(_impl.AxisGroupName))
        {
          return AxisGroup.None;
        }

        return new AxisGroup(_impl.AxisGroupName);
      }
    }

    public IList<string> getArgs()
    {
      return FdsChartUtilities.GenerateAttributeList(_impl.FdsChartAttributes).ToList();
    }

    public IDictionary<string, string> GetArgsAsDictionary()
    {
      // Returns a copy so callers can edit the dictionary without changing the behavior's
      // attributes.
      return new Dictionary<string, string>(_impl.FdsChartAttributes);
    }

    public void setArgs(IDictionary<string, string> args)
    {
      _impl.FdsChartAttributes = new Dictionary<string, string>(args);
    }

    /// <summary>
    /// Replaces all attributes; a duplicate key among the generated pairs makes Dictionary.Add
    /// throw, leaving a partly filled dictionary.
    /// </summary>
    public void setArgs(IList<string> args)
    {
      _impl.FdsChartAttributes = new Dictionary<string, string>();
      foreach (var arg in args)
      {
        _impl.FdsChartAttributes.Add(FdsChartUtilities.GenerateAttributePair(arg));
      }
    }

    public IList<long> getDrawStyles()
    {
      return _impl.DrawStyleIds.ToList();
    }

    public long getDefaultDrawStyle()
    {
      // Returns 0 when the behavior has no draw styles.
      return _impl.DrawStyleIds.FirstOrDefault();
    }

    public IEnumerable<string> getDefaultStats()
    {
      return _impl.DefaultStats;
    }

    public bool SupportsCompositeWeightings
    {
      get { return _impl.SupportsCompositeWeightings; }
    }

    public bool SupportsCompositeReturns
    {
      get { return _impl.SupportsCompositeReturns; }
    }

    public bool SupportsAnnotations
    {
      get { return _impl.SupportsAnnotations; }
    }

    public bool Removable
    {
      get { return _impl.Removable; }
    }

    public bool SupportsPeriod
    {
      get { return _impl.SupportsPeriod; }
    }

    public bool SupportsYAxis
    {
      get { return _impl.SupportsYAxis; }
    }
  }
}
