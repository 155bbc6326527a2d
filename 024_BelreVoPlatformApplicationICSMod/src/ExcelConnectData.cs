/*
 * Bundles an XML string, comparison tickers, benchmark tickers and a comp series string into one
 * read-only value, set once by the constructor and exposed only through getters.
 */
namespace BelreVo.Platform.Application.ICS.Model
{
  public struct ExcelConnectData
  {
    private readonly string _comparisonTickers;
    public string ComparisonTickers
    {
      get { return _comparisonTickers; }
    }

    private readonly string _benchmarkTickers;
    public string BenchmarkTickers
    {
      get { return _benchmarkTickers; }
    }

    private readonly string _xml;
    public string Xml
    {
      get
      {
        return _xml;
      }
    }

    private readonly string _compSeries;
    public string CompSeries
    {
      get
      {
        return _compSeries;
      }
    }

    /// <summary>
    /// Stores the arguments as given, with no null or format checks; xml comes first here. A
    /// default instance of the struct skips this constructor and leaves all four properties null.
    /// </summary>
    public ExcelConnectData(string xml, string comparisonTickers, string benchmarkTickers, string compSeries)
    {
      _xml = xml;
      _comparisonTickers = comparisonTickers;
      _benchmarkTickers = benchmarkTickers;
      _compSeries = compSeries;
    }
  }
}
