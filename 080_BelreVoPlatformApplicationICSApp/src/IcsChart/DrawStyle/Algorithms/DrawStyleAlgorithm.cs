/*
 * Applies a target draw style to a chart series in a fixed sequence, with subclasses supplying
 * only the per-style steps. ApplyDrawStyle first logs any data presenters not connected to the
 * view and undoes the previous style's attributes. It then lets the subclass arrange data children
 * and sets the ordered children on the series and on any additional parent series. Finally it
 * switches the draw style, sets the style's attributes and reapplies series coloring. Every role
 * lookup reads the one parameters object given at construction.
 */
namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    using BelreVo.Platform.Application.ICS.Application.FdsChart;
    using BelreVo.Platform.Application.ICS.Application.SeriesColorOptions;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.Utilities;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using BelreVo.Platform.Application.ICS.Utilities;

    using log4net;

    public abstract class DrawStyleAlgorithm
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(DrawStyleAlgorithm));

        private readonly AlgorithmApplyDrawStyleParameters _parameters;

        protected DrawStyleAlgorithm(AlgorithmApplyDrawStyleParameters parameters)
        {
            Contract.Requires(parameters != null);

            this._parameters = parameters;
        }

        /// <summary>
        /// Subclass hook that runs after the previous style's attributes are unset and before
        /// children are assigned to the series. Subclasses use it to attach role data, such as high
        /// or low values, under the primary data presenter.
        /// </summary>
        protected abstract void StructureDataChildren(IcsSeriesViewModel seriesPresenter);


        /// <summary>
        /// Returns null instead of throwing when no proxy was supplied for the role, so callers can
        /// treat a role as optional.
        /// </summary>
        protected DataProxy GetDataProxyByRole(string role)
        {
            DataProxy dataProxy;
            if (!this.DataProxiesByRoles.TryGetValue(role, out dataProxy))
            {
                return null;
            }

            return dataProxy;
        }

        private DataProxy GetColorDataProxy(IDrawStyleCategory drawStyleCategory)
        {
            Contract.Requires(drawStyleCategory != null);

            return this.GetDataProxyByRole(drawStyleCategory.ColorRole);
        }

        protected IEnumerable<DataProxy> DataProxies
        {
            get
            {
                return this.DataProxiesByRoles.Values;
            }
        }

        protected IDictionary<string, DataProxy> DataProxiesByRoles
        {
            get
            {
                return this._parameters.DataProxiesByRole;
            }
        }

        /// <summary>
        /// Logging only: a connected presenter returns at once. For an unconnected one, the active
        /// chart document is fetched asynchronously, and the error with its file path is written on
        /// the model side only if that fetch ran to completion. The draw-style application does not
        /// wait for this.
        /// </summary>
        private static void LogPresentersNotConnectedEvent(IServiceProvider services, FdsChartObjectViewModel presenter)
        {
            if (presenter.IsConnectedToView)
            {
                return;
            }

            var chartDocService = services.GetServiceOrThrow<IChartsServices>();
            var coordinator = services.GetServiceOrThrow<ICoordinator>();

            coordinator.ContinueOnModel(
                chartDocService.GetActiveChartDocumentInfoAsync(),
                (DocumentInfo docInfo) =>
                {
                    string guiFilePath = docInfo.GuiFilePathInfo.ToStringWithSignature();
                    Log.Error($"Error: ObjectNotConnectedToView occurs in {guiFilePath}");
                    LogUsageUtilities.LogAsJsonValue("ObjectNotConnectedToView", "DocumentFilePath", guiFilePath);
                },
                System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }


        public void ApplyDrawStyle(IServiceProvider services, IcsSeriesViewModel seriesViewModel)
        {
            Contract.Requires(services != null);
            Contract.Requires(seriesViewModel != null);

            foreach (FdsChartDataPresenter dataPresenter in seriesViewModel.DataPresenters)
            {
                LogPresentersNotConnectedEvent(services, dataPresenter);
            }

            FdsChartSeriesPresenter seriesPresenter = seriesViewModel.Presenter;

            AlgorithmApplyDrawStyleParameters parameters = this._parameters;
            IcsDrawStyle previousDrawStyle = parameters.PreviousDrawStyle;
            IcsDrawStyle targetDrawStyle = parameters.TargetDrawStyle;
            IEnumerable<string> otherSeriesParents = parameters.AdditionalDataParents;
            IEnumerable<string> extraChildren = parameters.AdditionalChildren;

            // With no previous style, as on a first application, there are no attributes to undo.
            if (previousDrawStyle != null)
            {
                this.UnsetChartAttributes(seriesPresenter, previousDrawStyle);
            }

            // Structuring runs before the series children are set, so the primary data presenter's
            // own children are in place first.
            this.StructureDataChildren(seriesViewModel);

            IEnumerable<string> childrenNamesFromDrawStyleInOrder = this.GetChildrenEnumerableForDrawStyleInOrder(targetDrawStyle);
            this.SetChildrenOfSeriesParents(services, seriesPresenter, otherSeriesParents, childrenNamesFromDrawStyleInOrder, extraChildren);
            seriesPresenter.DrawStyle = targetDrawStyle.FdsChartDrawStyle;

            // this needs to happen after Draw style is set
            this.SetChartAttributes(seriesPresenter, targetDrawStyle);
            DrawStyleAlgorithm.ApplyColorSetting(seriesViewModel);
        }

        /// <summary>
        /// Apply the color setting of series.
        /// </summary>
        /// <param name="seriesViewModel">The series view model</param>
        private static void ApplyColorSetting(IcsSeriesViewModel seriesViewModel)
        {
            // Series outside the coloring framework are left as they are. For the others, the
            // stored color setting is applied after the new style and attributes.
            if (!seriesViewModel.SupportsSeriesColoringFramework)
            {
                return;
            }

            seriesViewModel.SeriesColorSetting.Apply(seriesViewModel.Presenter);
        }

        /// <summary>
        /// The target category gives the name order, based on which role proxies are present.
        /// Subclasses may override this.
        /// </summary>
        protected virtual IEnumerable<string> GetChildrenEnumerableForDrawStyleInOrder(IcsDrawStyle drawStyle)
        {
            return drawStyle.DrawStyleCategory.GetChildrenForDrawStyleInOrder(this.DataProxiesByRoles);
        }

        private void SetChildrenOfSeriesParents(
            IServiceProvider services,
            FdsChartSeriesPresenter seriesPresenter,
            IEnumerable<string> otherSeriesParents,
            IEnumerable<string> childrenNamesFromDrawStyleInOrder,
            IEnumerable<string> unknownFdsChartObjectIds)
        {
            // The main series also receives the extra child ids. Each additional parent series
            // gets a new presenter for its id and only the ordered draw-style children, with null
            // passed for extra ids.
            seriesPresenter.GetAndSetChildren(childrenNamesFromDrawStyleInOrder, unknownFdsChartObjectIds);

            foreach (string parentId in otherSeriesParents)
            {
                var seriesPresenterOfAdditionalParent = new FdsChartSeriesPresenter(services, parentId);
                LogPresentersNotConnectedEvent(services, seriesPresenterOfAdditionalParent);
                seriesPresenterOfAdditionalParent.GetAndSetChildren(childrenNamesFromDrawStyleInOrder, null);
            }
        }

        protected virtual void SetChartAttributes(FdsChartSeriesPresenter seriesPresenter, IcsDrawStyle drawStyle)
        {
            // True exactly when a proxy exists for the category's color role. A new style without
            // color data therefore sets the flag back to false.
            bool colorDataContainsSeriesValues = this.GetColorDataProxy(drawStyle.DrawStyleCategory) != null;
            seriesPresenter.ColorDataContainsSeriesColorIndexValues = colorDataContainsSeriesValues;
        }

        /// <summary>
        /// Empty by default, and called only when a previous style exists.
        /// </summary>
        protected virtual void UnsetChartAttributes(FdsChartSeriesPresenter seriesPresenter, IcsDrawStyle previousDrawStyle)
        {
        }

        /// <summary>
        /// Appends default values until index is a valid position. For example, Count 2 and index 4
        /// adds three items, giving Count 5. Nothing is added when index is already below Count.
        /// </summary>
        protected static void ExpandListIfNecesary<T>(int index, IList<T> listToExpand)
        {
            for (int length = listToExpand.Count; length <= index; ++length)
            {
                listToExpand.Add(default(T));
            }
        }

        /// <summary>
        /// Returns capacity empty strings so slots can be assigned by index; any slot left
        /// unassigned stays empty.
        /// </summary>
        protected static IList<string> GenerateListOfEmptyStrings(int capacity)
        {
            IEnumerable<string> list = Enumerable.Repeat(string.Empty, capacity);
            return list.ToList();
        }
    }
}
