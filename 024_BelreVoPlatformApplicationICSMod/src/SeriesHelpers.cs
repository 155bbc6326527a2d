namespace BelreVo.Platform.Application.ICS.Model
{
  using System.Diagnostics.Contracts;
  using System.Globalization;
  using System.Text;

  using Core.Logging;

  internal static class SeriesHelpers
  {
    #region SeriesIdMapping
    // +===============+=============+=============+============+
    // | PlotId        | 1           | 2           | 3          |
    // +---------------+-------------+-------------+------------+
    // | SeriesId      | 1   | 2     | 1           | 1          |
    // +---------------+-----+-------+-------------+------------+
    // | SeriesIndex   | 0   | 1     | 0           | 0          |
    // +---------------+-----+-------+-------------+------------+
    // | AutoColor     | 0   | 1     | 2           | 3          |
    // +---------------+-----+-------+-------------+------------+
    // | MappingBase1  | P1_S1_| N/A   | P2_S1_     | P3_S1_     |
    // +---------------+-----+-------+-------------+------------+
    // | MappingBase2  | N/A | P1_S2_| N/A         | N/A        |
    // +===============+=====+=======+=============+============+
    //
    // DOC: (1) AutoColorIndex shouldn't be zero as it conflicts with Date series.
    // Color series will likely always be P1_S1_ and not something that is adjustable.
    // DOC: (2) Date needs P0S0 prefix to avoid conflict when [-1].
    #endregion

    // Used for DataFetcher, Data Format page
    private const string SeriesMappingBaseNameFormat = "P{0}_S{1}_";

    // Used for DataFetcher, Data Format page,
    // for composite series.
    // Ex.
    //     MSFT: P1_S3_
    //     SPX:  P1_S3_C1
    // Plot 1, Series 3, Composite 1 (first in this case)
    private const string CompSeriesMappingBaseNameFormat = "P{0}_S{1}_C{2}_";

    /// <summary>
    /// Builds the "P{plot}_S{series}_" mapping prefix, or "P{plot}_S{series}_C{comp}_" for
    /// composite series, where the composite takes plot and series numbers from its primary series.
    /// For plot 1, series 3, composite 1 this gives "P1_S3_C1_".
    /// </summary>
    public static string GetSeriesMappingBaseName(ICS_Series series, int seriesCountOffset = 0)
    {
      var provider = NumberFormatInfo.CurrentInfo;

      if (series is ICS_CompSeries)
      {
        ICS_CompSeries compSeries = (ICS_CompSeries)series;
        ICS_Series parentSeries = compSeries.GetPrimarySeries();

        int plotNum = parentSeries.PlotNumber;
        int seriesNum = parentSeries.GetSeriesNum();
        int compNum = compSeries.GetSeriesNum();

        // Any number below 1 means the series is not placed yet, so an empty prefix is returned
        // instead of a malformed name.
        if (plotNum < 1 || seriesNum < 1 || compNum < 1)
        {
          // Should not happen under normal condition
          return string.Empty;
        }

        // The offset is applied after validation, so an offset of 1 previews the next composite
        // number, e.g. C1 becomes C2.
        compNum += seriesCountOffset;

        return string.Format(
            CompSeriesMappingBaseNameFormat,
            plotNum.ToString(provider),
            seriesNum.ToString(provider),
            compNum.ToString(provider));
      }
      else
      {
        // A plain series whose parent is not a plot gets no prefix and falls through to the empty
        // string.
        if (series.Parent is ICS_Plot)
        {
          //Common case
          int plotNum = series.PlotNumber;
          int seriesNum = series.GetSeriesNum();

          if (plotNum < 1 || seriesNum < 1)
          {
            // Should not happen under normal condition
            return string.Empty;
          }

          seriesNum += seriesCountOffset;

          return string.Format(
              SeriesMappingBaseNameFormat,
              plotNum.ToString(provider),
              seriesNum.ToString(provider));
        }
      }

      return string.Empty;
    }

    /// <summary>
    /// Older naming scheme that numbers by auto color index plus one rather than by series number;
    /// auto color index 0 becomes S1.
    /// </summary>
    public static string GetOldSeriesMappingBaseName(ICS_Series series)
    {
      // Used for DataFetcher, Data Format page
      int plotNumber = (series.PlotNumber);
      int seriesIndex = (series.GetSeriesAutoColorIndex() + 1);

      // Invalid numbers are only logged, not rejected, so the returned name may contain zero or
      // negative numbers.
      if (plotNumber < 1 || seriesIndex < 1)
      {
        AtlasLogger.Info("Something goes wrong when getting series or plot numbers");
      }

      return string.Format(SeriesMappingBaseNameFormat, plotNumber, seriesIndex);
    }

    /// <summary>
    /// Previews the mapping name a series would get if added as a composite: composites use the
    /// next composite number, while a primary series gets its own prefix with "C1_" appended.
    /// </summary>
    public static string GetNextIDSeriesMappingBaseName(ICS_Series series)
    {
      // Used for ICS-ID
      // Doc: ICS-3840 requirements, should preview as one would normally
      // have added the series.

      //Note:
      // * assuming series is primary
      // * assuming no other composite series that could impact numbering offset

      //Note(1) #63: for ICS-id, compString is the same as primaryString,
      //Note(2) WHERE compSeries is primarySeries 
      if (series is ICS_CompSeries)
      {
        return GetNextSeriesMappingBaseName(series);
      }

      //#63: return the above work-around with a comp offset
      return GetSeriesMappingBaseName(series) + "C1_";
    }

    /// <summary>
    /// Same as GetSeriesMappingBaseName with an offset of 1, previewing the number the next series
    /// or composite would take.
    /// </summary>
    public static string GetNextSeriesMappingBaseName(ICS_Series series)
    {
      return GetSeriesMappingBaseName(series, 1);
    }

    /// <summary>
    /// Wraps a name as an X data reference, e.g. "ABC" becomes "X(ABC)".
    /// </summary>
    public static string GetXDataName(string name)
    {
      var sb = new StringBuilder();

      // Ex. X(ABC)
      sb.Append("X(").Append(name).Append(")");

      return sb.ToString();
    }

    /// <summary>
    /// Wraps a name as a Y data reference, e.g. "ABC" becomes "Y(ABC)".
    /// </summary>
    public static string GetYDataName(string name)
    {
      var sb = new StringBuilder();

      // Ex. Y(ABC)
      sb.Append("Y(").Append(name).Append(")");

      return sb.ToString();
    }
  }
}
