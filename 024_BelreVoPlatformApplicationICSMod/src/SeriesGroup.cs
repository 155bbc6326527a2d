namespace BelreVo.Platform.Application.ICS.Model
{
  using System.Collections.Generic;
  using System.Diagnostics.Contracts;
  using System.Linq;
  using ChartBasicObjects.Series;
  using General;
  using Services;

  /// <summary>
  /// Wraps a series behavior group from the library together with the state it was looked up in.
  /// </summary>
  public class SeriesGroup
  {
    private State _state;

    private SeriesBehaviorGroup _impl;
    public SeriesBehaviorGroup SeriesBehaviorGroup { get { return _impl; } }

    /// <summary>
    /// Builds new SeriesInfo wrappers on every read, so edits to the returned objects are not kept
    /// by the group.
    /// </summary>
    public List<SeriesInfo> Series { get { return _impl.Series.Select(s => new SeriesInfo(s)).ToList(); } }

    public SeriesGroup(State state, SeriesBehaviorGroup group)
    {
      _state = state;
      this._impl = group;
    }

    public string getSeriesId()
    {
      return _impl.Id;
    }

    public bool hasMultipleSeries()
    {
      // True only when the group holds two or more series; avoids counting the whole sequence.
      return _impl.Series.Skip(1).Any();
    }
  }
}
