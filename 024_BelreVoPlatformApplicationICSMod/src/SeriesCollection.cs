namespace BelreVo.Platform.Application.ICS.Model
{
  using System.Diagnostics.CodeAnalysis;
  using System.Diagnostics.Contracts;
  using ChartBasicObjects.Series;
  using Services;
  using Utilities;

  [SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")]
  public class SeriesCollection
  {
    private State _state;
    private readonly ISeriesLibrary _library;

    public SeriesCollection(State state, ISeriesLibrary library)
    {
      _state = state;
      _library = library;
    }

    /// <summary>
    /// Returns null when the key is not in the library.
    /// </summary>
    public SeriesGroup getSeriesGroup(string seriesKey)
    {
      SeriesBehaviorGroup group;

      if (!_library.TryGetSeriesGroup(seriesKey, out group))
      {
        return null;
      }

      return new SeriesGroup(_state, group);
    }

    /// <summary>
    /// An unknown id never yields null: it falls back to the library's default series behavior.
    /// </summary>
    public SeriesInfo getSeries(string seriesId)
    {
      SeriesBehavior series;

      if (!_library.TryGetSeries(seriesId, out series))
      {
        series = _library.DefaultSeriesBehavior;
      }

      return new SeriesInfo(series);
    }

    public SeriesInfo getValuationLineSeries()
    {
      return getSeries("Uber Reference Line");
    }

    public SeriesInfo getPriceSeries()
    {
      return getSeries("Price");
    }

    public SeriesInfo getVolumeSeries()
    {
      return getSeries("Volume");
    }

    public SeriesInfo getColorSeries()
    {
      return getSeries("Color");
    }

    public SeriesInfo getTotalReturnSeries()
    {
      return getSeries("Total Return");
    }

    public SeriesInfo getDateSeries()
    {
      return getSeries("Date");
    }
  }
}
