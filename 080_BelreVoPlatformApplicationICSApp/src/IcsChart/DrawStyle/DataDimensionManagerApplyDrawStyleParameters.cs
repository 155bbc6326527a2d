using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.FdsChart;
using BelreVo.Platform.Application.ICS.Model.Proxies;


namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle
{
  /// <summary>
  /// Converts the Draw Style Changed Event Args into parameter for the data dimension manager
  /// or for the algorithms.
  /// </summary>
  public sealed class DataDimensionManagerApplyDrawStyleParameters
  {
    #region Constructors

    /// <summary>
    /// Initializes a new instance of the <see cref="DataDimensionManagerApplyDrawStyleParameters"/> class.
    /// <see cref="DataDimensionManagerApplyDrawStyleParameters.Create"/> can also be used to create an instance of this class.
    /// </summary>
    /// <param name="addDataObjectParametersByDimensionProxyLookup">The lookup of Add Data Object Parameters keyed off of Data Dimension Proxies.</param>
    /// <param name="drawStyleTicket">The ticket for the draw style algorithms.</param>
    /// <param name="seriesDataChannelId">The id of the data channel that corresponds to primary series data.</param>
    public DataDimensionManagerApplyDrawStyleParameters(IDictionary<DataDimensionProxy, AddFdsChartDataObjectParameters> addDataObjectParametersByDimensionProxyLookup, AlgorithmApplyDrawStyleParameters drawStyleTicket, int seriesDataChannelId)
    {
      // The lookup and ticket are stored as given, without copying.
      Contract.Requires(addDataObjectParametersByDimensionProxyLookup != null);
      Contract.Requires(drawStyleTicket != null);

      AddDataObjectParametersByDimensionProxyLookup = addDataObjectParametersByDimensionProxyLookup;
      DrawStyleTicket = drawStyleTicket;
      SeriesDataChannelId = seriesDataChannelId;
    }
    #endregion

    #region Public Nonstatic Properties

    /// <summary>
    /// Gets a lookup of Add Data Object Parameters based on the corresponding <see cref="DataDimensionProxy"/> instance.
    /// </summary>
    public IDictionary<DataDimensionProxy, AddFdsChartDataObjectParameters> AddDataObjectParametersByDimensionProxyLookup { get; private set; }

    /// <summary>
    /// Gets the ticket for the draw style algorithms.
    /// </summary>
    public AlgorithmApplyDrawStyleParameters DrawStyleTicket { get; private set; }

    /// <summary>
    /// Gets the id of the data channel that corresponds to primary series data.
    /// </summary>
    public int SeriesDataChannelId { get; private set; }

    #endregion

    #region Public Static Methods

    /// <summary>
    /// Creates a new instance of this class based on the given input.
    /// </summary>
    /// <param name="dataProxies">The data proxies to apply the draw style changes to.</param>
    /// <param name="args">The ticket used to change the draw style.</param>
    /// <param name="previousDrawStyle">Optional parameter. The previous <see cref="IcsDrawStyle"/>.</param>
    /// <returns>A new <see cref="DataDimensionManagerApplyDrawStyleParameters"/> instance.</returns>
    public static DataDimensionManagerApplyDrawStyleParameters Create(IEnumerable<DataProxy> dataProxies,
      DrawStyleChangedEventArgs args, IcsDrawStyle previousDrawStyle = null)
    {
      Contract.Requires(dataProxies != null);
      Contract.Requires(args != null);

      // Build a lookup of data proxies, keyed by their data source id.
      IDictionary<string, DataProxy> dataSourceIdToDataProxiesLookup = dataProxies.ToDictionary(dataProxy => dataProxy.DataItemId);

      // Build a lookup of data proxies, keyed by their role.
      IDictionary<string, DataProxy> roleToDataProxyLookup = new Dictionary<string, DataProxy>();

      // Build a lookup of data dimension proxies, keyed by their name.
      IDictionary<string, DataDimensionProxy> dataDimensionNameLookup = new Dictionary<string, DataDimensionProxy>();

      // Build the lookup.
      foreach (KeyValuePair<string, string> roleDataSourceIdPair in args.DrawStyleRoleToDataSourceIdCollection)
      {
        string dataSourceId = roleDataSourceIdPair.Value;
        string role = roleDataSourceIdPair.Key;

        // Throws KeyNotFoundException if a role names a data source that is not among dataProxies.
        DataProxy dataProxy = dataSourceIdToDataProxiesLookup[dataSourceId];

        // Add throws on a duplicate role.
        roleToDataProxyLookup.Add(role, dataProxy);
        if (role == args.DrawStyle.DrawStyleCategory.PrimaryRole)
        {
          // Only the primary role contributes its X dimension; every role contributes Y. Two
          // proxies whose dimensions share a name make Add throw.
          dataDimensionNameLookup.Add(dataProxy.X.Name, dataProxy.X);
        }
        dataDimensionNameLookup.Add(dataProxy.Y.Name, dataProxy.Y);
      }

      // Re-key the add data object parameters collection.
      IDictionary<DataDimensionProxy, AddFdsChartDataObjectParameters> newLookup = new Dictionary<DataDimensionProxy, AddFdsChartDataObjectParameters>();
      foreach (AddFdsChartDataObjectParameters addParameter in args.AddDataObjectParametersCollection)
      {
        string name = addParameter.Name;
        // Each add parameter must name a dimension collected above, or the indexer throws.
        DataDimensionProxy dataDimension = dataDimensionNameLookup[name];

        newLookup.Add(dataDimension, addParameter);
      }

      // previousDrawStyle may be null when Create was called without it.
      AlgorithmApplyDrawStyleParameters drawStyleMethod = new AlgorithmApplyDrawStyleParameters(previousDrawStyle, args.DrawStyle, args.AdditionalChildren,  args.AdditionalDataParents, roleToDataProxyLookup);

      return new DataDimensionManagerApplyDrawStyleParameters(newLookup, drawStyleMethod, args.SeriesDataChannelId);
    }

    #endregion
  }
}
