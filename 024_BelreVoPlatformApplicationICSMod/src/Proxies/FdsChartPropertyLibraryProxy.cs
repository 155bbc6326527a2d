/*
 * Proxies the property library: it exposes its categories as category proxies built by the
 * factory, runs save and value reads on the model thread, and relays the library's set and remove
 * notifications to subscribers on the UI thread. The two public events are backed by
 * WeakAwareEvent fields through custom add and remove accessors. The library events are hooked in
 * the constructor and, in this code, never unhooked.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using BelreVo.Platform.Application.ICS.General;
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using Core;
    using Property;

    /// <summary>
    /// proxy to FDS Chart Properties Library.
    /// </summary>
    public class FdsChartPropertyLibraryProxy : ModelProxy
    {
        private readonly IProxyFactory _proxyFactory;
        private readonly PropertyLibrary _propertyLibrary;
        private readonly TransformedCollectionProperty<KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>, FdsChartPropertyCategoryProxy> _propertyCategories;
        private readonly WeakAwareEvent<PropertiesAddOrRemovedEventArgs> _setPropertiesToFdsChart = new WeakAwareEvent<PropertiesAddOrRemovedEventArgs>();
        private readonly WeakAwareEvent<PropertiesAddOrRemovedEventArgs> _removePropertiesFromFdsChart = new WeakAwareEvent<PropertiesAddOrRemovedEventArgs>();

        public event EventHandler<PropertiesAddOrRemovedEventArgs> SetPropertiesToFdsChart
        {
            add { _setPropertiesToFdsChart.Add(value); }
            remove { _setPropertiesToFdsChart.Remove(value); }
        }

        public event EventHandler<PropertiesAddOrRemovedEventArgs> RemovePropertiesFromFdsChart
        {
            add { _removePropertiesFromFdsChart.Add(value); }
            remove { _removePropertiesFromFdsChart.Remove(value); }
        }

        public FdsChartPropertyLibraryProxy(PropertyLibrary library, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(library, coordinator, proxyFactory)
        {
            _propertyLibrary = library;
            // Both library notifications go to handlers that switch to the UI thread before
            // raising this proxy's events.
            _propertyLibrary.SetPropertiesToFdsChart += OnSetPropertiesToFdsChart;
            _propertyLibrary.RemovePropertiesFromFdsChart += OnRemovePropertiesFromFdsChart;
            _proxyFactory = proxyFactory;

            // Builds the proxy list from the library's "Categories" key/value pairs. PairToProxy
            // ignores the key and builds the proxy from the category value alone.
            _propertyCategories = TransformCollection<KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>, FdsChartPropertyCategoryProxy>(
                "Categories",
                _propertyLibrary,
                PairToProxy,
                "Categories");
        }

        /// <summary>
        /// Despite its name, this returns the category proxies, not individual properties.
        /// </summary>
        public IList<FdsChartPropertyCategoryProxy> Properties => _propertyCategories.Value;

        private FdsChartPropertyCategoryProxy PairToProxy(
            KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory> categoryPair)
        {
            return _proxyFactory.GetPropertyCategoryProxy(categoryPair.Value);
        }

        /// <summary>
        /// Saves all FdsChart Current values.
        /// </summary>
        public Task SavePropertiesAsync()
        {
            return Coordinator.ScheduleOnModel(() =>
            {
                _propertyLibrary.SaveProperties();
            }, TaskCreationOptions.None);
        }

        public Task<List<ChartAttribute>> GetAllPropertiesCurrentValuesAsync()
        {
            // The library is read on the model thread, and the returned list becomes the task
            // result.
            return Coordinator.ScheduleOnModel(() =>
            {
                return _propertyLibrary.GetAllPropertiesCurrentValues();
            }, TaskCreationOptions.None);
        }

        /// <summary>
        /// Updates FdsChart with the library values.
        /// </summary>
        public void SetAllPropertiesCurrentValuesToFdsChart()
        {
            // Reads the values on the model thread, then passes them to OnSetPropertiesToFdsChart
            // on the UI thread. A faulted or cancelled read raises nothing.
            Coordinator.ContinueOnUI(
                GetAllPropertiesCurrentValuesAsync(),
                s => OnSetPropertiesToFdsChart(s),
                TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private void OnSetPropertiesToFdsChart(IList<ChartAttribute> propsToSet)
        {
            // Scheduling on the UI thread means subscribers run there whichever thread raised the
            // library event; the list is passed as received.
            Coordinator.ScheduleOnUI(() => { _setPropertiesToFdsChart?.Invoke(this, new PropertiesAddOrRemovedEventArgs(propsToSet)); }, TaskCreationOptions.None);
        }

        private void OnRemovePropertiesFromFdsChart(IList<ChartAttribute> propsToRemove)
        {
            Coordinator.ScheduleOnUI(() => { _removePropertiesFromFdsChart?.Invoke(this, new PropertiesAddOrRemovedEventArgs(propsToRemove)); }, TaskCreationOptions.None);
        }
    }
}
