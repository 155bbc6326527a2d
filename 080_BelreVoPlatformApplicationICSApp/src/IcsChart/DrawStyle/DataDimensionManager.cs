/*
 * Owns the data presenters connected under one chart series and routes incoming data to them.
 * ApplyDrawStyle replaces the whole set of presenters, runs the matching draw-style algorithm,
 * then records the active style and the data channel id. ApplyDataValues accepts data only for
 * that recorded channel and writes each payload to the presenter with the same name. The
 * name-to-presenter dictionary is the shared state: disconnecting empties it, connecting rebuilds
 * it, and every lookup reads it. Data values are ignored until a draw style has been applied.
 */
namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    using BelreVo.Platform.Application.ICS.Application.FdsChart;
    using BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
    using BelreVo.Platform.Application.ICS.Model.FdsChart;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using BelreVo.Platform.Application.ICS.Model.Services;
    using BelreVo.Platform.Application.ICS.Utilities;

    using log4net;

    public sealed class DataDimensionManager
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(DataDimensionManager));

        private readonly IServiceProvider _services;

        private readonly IcsSeriesViewModel _seriesViewModel;

        /// <summary>
        /// Null until the first successful ApplyDrawStyle; while it is null, incoming data is
        /// ignored.
        /// </summary>
        private int? _seriesDataChannelId;

        /// <summary>
        /// Keyed by presenter name. ConnectFdsChartDataPresenters replaces it as a whole instead of
        /// editing it in place.
        /// </summary>
        private IDictionary<string, FdsChartDataPresenter> _dataPresentersByName;

        public DataDimensionManager(IServiceProvider services, IcsSeriesViewModel seriesViewModel)
        {
            Contract.Requires(services != null);
            Contract.Requires(seriesViewModel != null);
            // The series must start with no data children other than generated ones.
            Contract.Requires(DataDimensionManager.IsSeriesPresenterChildless(services, seriesViewModel.Presenter));

            this._seriesViewModel = seriesViewModel;
            this._dataPresentersByName = new Dictionary<string, FdsChartDataPresenter>();
            this._services = services;
        }

        public IcsDrawStyle ActiveDrawStyle { get; private set; }

        public IEnumerable<FdsChartDataPresenter> DataPresenters
        {
            get
            {
                return this._dataPresentersByName.Values;
            }
        }

        private FdsChartSeriesPresenter SeriesPresenter
        {
            get
            {
                return this._seriesViewModel.Presenter;
            }
        }

        /// <summary>
        /// Reading this before a value is set throws, so callers check IsSeriesDataChannelIdOpen
        /// first.
        /// </summary>
        private int SeriesDataChannelId
        {
            get
            {
                return this._seriesDataChannelId.Value;
            }

            set
            {
                this._seriesDataChannelId = value;
            }
        }

        private bool IsSeriesDataChannelIdOpen
        {
            get
            {
                return this._seriesDataChannelId.HasValue;
            }
        }

        /// <summary>
        /// Counts a series as childless when it has no data children or when every child is a
        /// generated object. It connects a presenter for each child name, stops at the first
        /// non-generated one, and logs all child names before returning false.
        /// </summary>
        public static bool IsSeriesPresenterChildless(
            IServiceProvider services,
            FdsChartSeriesPresenter seriesPresenter)
        {
            Contract.Requires(seriesPresenter != null);
            Contract.Requires(services != null);

            IEnumerable<string> seriesPresenterDataChildrenNames = seriesPresenter.DataChildrenNames;
            if (!seriesPresenterDataChildrenNames.Any())
            {
                return true;
            }

            bool isChildless = true;
            foreach (string childName in seriesPresenterDataChildrenNames)
            {
                var childDataPresenter = FdsChartDataPresenter.CreateConnectedPresenter(services, childName);
                isChildless &= childDataPresenter.IsGenerated;
                if (!isChildless)
                {
                    break;
                }
            }

            if (isChildless)
            {
                return true;
            }

            DataDimensionManager.Log.WarnFormat("FC_SERIES '{0}' is not childless. It has the following children '{1}'",
                                                seriesPresenter.Name,
                                                string.Join(",", seriesPresenterDataChildrenNames));

            return false;
        }

        public FdsChartDataPresenter GetDataPresenter(string fdsChartObjectName)
        {
            Contract.Requires(fdsChartObjectName != null);

            FdsChartDataPresenter dataPresenter;
            if (!this._dataPresentersByName.TryGetValue(fdsChartObjectName, out dataPresenter))
            {
                return null;
            }

            return dataPresenter;
        }

        /// <summary>
        /// A missing name is passed to the logger's CreateExceptionAndThrow with an
        /// InvalidOperationException factory.
        /// </summary>
        public FdsChartDataPresenter GetDataPresenterOrThrow(string fdsChartObjectName)
        {
            FdsChartDataPresenter dataPresenter = this.GetDataPresenter(fdsChartObjectName);
            if (dataPresenter != null)
            {
                return dataPresenter;
            }

            DataDimensionManager.Log.CreateExceptionAndThrow<InvalidOperationException>(
                string.Format("FDSChart data presenter was not found via '{0}'", fdsChartObjectName),
                msg => new InvalidOperationException(msg));

            return null;
        }

        public void ApplyDrawStyle(DataDimensionManagerApplyDrawStyleParameters parameters)
        {
            Contract.Requires(parameters != null);

            // Checked before anything changes, so a disconnected series keeps its presenters and
            // active style.
            if (!this.SeriesPresenter.IsConnectedToView)
            {
                throw new InvalidOperationException(
                    string.Format(
                        "Series '{0}' is not connected to FDSChart. Series must be connected to apply a draw style.",
                        this.SeriesPresenter.Name));
            }

            AlgorithmApplyDrawStyleParameters drawStyleTicket = parameters.DrawStyleTicket;
            IcsDrawStyle targetDrawStyle = drawStyleTicket.TargetDrawStyle;

            // Old presenters are disconnected first, so the series is childless again before the
            // new data objects are created from the dimension lookup.
            this.DisconnectFdsChartDataPresenters();
            this.ConnectFdsChartDataPresenters(parameters.AddDataObjectParametersByDimensionProxyLookup);

            // The target category picks the algorithm. If the algorithm throws, ActiveDrawStyle
            // and the channel id keep their previous values, because they are set only afterwards.
            DrawStyleAlgorithm algorithm = DrawStyleAlgorithmFactory.Create(drawStyleTicket);
            algorithm.ApplyDrawStyle(this._services, this._seriesViewModel);

            this.ActiveDrawStyle = targetDrawStyle;
            this.SeriesDataChannelId = parameters.SeriesDataChannelId;
            // Redraws last, once presenters, children, style and attributes are all in place.
            this.SeriesPresenter.RefreshView();
        }

        public void ApplyDataValues(SeriesDataPointsChangedEventArgs parameters)
        {
            Contract.Requires(parameters != null);

            // Events that arrive before any draw style was applied are dropped without error.
            if (!this.IsSeriesDataChannelIdOpen)
            {
                return;
            }

            int seriesDataChannelId = this.SeriesDataChannelId;
            // Events for another channel are also dropped; for example, a manager on channel 7
            // ignores an event for channel 8.
            if (parameters.SeriesDataChannelId != seriesDataChannelId)
            {
                return;
            }

            DataOperationType dataOperation = parameters.DataOperation;
            IEnumerable<DataPayload> dataPayloads = parameters.DataPayloads;
            // Date-time values are adjusted to the host's time zone according to each presenter's
            // data type before they are written.
            TimeZoneInfo expectTimeZone = this._services.GetServiceOrThrow<IHostSettingsService>().TimeZone;
            foreach (DataPayload dataPayload in dataPayloads)
            {
                string dataName = dataPayload.Name;
                // Every payload name must match a connected presenter. An unknown name throws and
                // stops the remaining payloads, while earlier payloads stay written.
                FdsChartDataPresenter dataPresenter = this.GetDataPresenterOrThrow(dataName);

                IEnumerable<object> dataValues = dataPayload.DataValues;
                dataValues = FdsChartUtilities.NormalizeDateTimeValues(dataValues, dataPresenter.DataType, expectTimeZone);
                switch (dataOperation)
                {
                    // Replace depends on IsRequired, Append adds to the existing data, and Merge
                    // rewrites data starting at FirstAffectedIndex.
                    case DataOperationType.Replace:
                        DataDimensionManager.DispatchReplaceCall(parameters, dataPresenter, dataValues);
                        break;
                    case DataOperationType.Append:
                        dataPresenter.AppendData(dataValues);
                        break;
                    case DataOperationType.Merge:
                        dataPresenter.ReplaceDataStartingAt(dataValues, parameters.FirstAffectedIndex);
                        break;
                    // Any other operation value throws.
                    default:
                        throw new NotSupportedException("Operation not supported.");
                }
            }
        }

        /// <summary>
        /// A required replace uses ReplaceData; an optional one uses TryReplaceData with false as
        /// its second argument.
        /// </summary>
        private static void DispatchReplaceCall(SeriesDataPointsChangedEventArgs parameters, FdsChartDataPresenter dataPresenter, IEnumerable<object> data)
        {
            if (parameters.IsRequired)
            {
                dataPresenter.ReplaceData(data);
            }
            else
            {
                dataPresenter.TryReplaceData(data, false);
            }
        }

        public void ApplyIsTreatAsIndexMode(bool isTreatAsIndexMode)
        {
            // Only the series' X data child is affected. It must be among the connected
            // presenters, or the lookup throws.
            string xDataChildName = this.SeriesPresenter.XDataChildName;
            FdsChartDataPresenter xDataChildPresenter = this.GetDataPresenterOrThrow(xDataChildName);
            xDataChildPresenter.TreatDataAsIndexValues = isTreatAsIndexMode;
        }

        private void DisconnectFdsChartDataPresenters()
        {
            Contract.Ensures(DataDimensionManager.IsSeriesPresenterChildless(this._services, this._seriesViewModel.Presenter));

            // The snapshot is taken before clearing so each presenter can still be disconnected.
            // With none connected, the method returns at once.
            FdsChartDataPresenter[] dataPresentersToDisconnect = this.DataPresenters.ToArray();
            if (!dataPresentersToDisconnect.Any())
            {
                return;
            }

            // The dictionary is emptied before the loop, so if a disconnect throws, the manager
            // already lists none of the old presenters.
            this._dataPresentersByName.Clear();

            foreach (FdsChartDataPresenter dataPresenter in dataPresentersToDisconnect)
            {
                dataPresenter.DisconnectFromView();
            }
        }

        private void ConnectFdsChartDataPresenters(IDictionary<DataDimensionProxy, AddFdsChartDataObjectParameters> addDataObjectParams)
        {
            // Built locally and assigned only at the end. A failure midway leaves the field as it
            // was before this call, which ApplyDrawStyle has already emptied.
            IDictionary<string, FdsChartDataPresenter> dataPresentersByName = new Dictionary<string, FdsChartDataPresenter>();
            foreach (KeyValuePair<DataDimensionProxy, AddFdsChartDataObjectParameters> pair in addDataObjectParams)
            {
                AddFdsChartDataObjectParameters application = pair.Value;
                FdsChartDataPresenter dataPresenter = FdsChartDataPresenter.CreateAndConnectPresenter(this._services, application);

                if (dataPresenter == null)
                {
                    DataDimensionManager.Log.CreateExceptionAndThrow<InvalidOperationException>(
                        string.Format("Did not create connected data presenter. Name: '{0}'", application.Name),
                        s => new InvalidOperationException(s));
                }

                // If two parameter entries produce the same presenter name, Dictionary.Add throws
                // ArgumentException.
                dataPresentersByName.Add(dataPresenter.Name, dataPresenter);
            }

            this._dataPresentersByName = dataPresentersByName;
        }
    }
}
