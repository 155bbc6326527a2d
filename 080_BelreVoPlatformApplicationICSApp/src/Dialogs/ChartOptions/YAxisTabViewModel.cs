/*
 * Backs the Y axis tab of chart options, where each listed series picks an AxisType by its display
 * description. A static map from description to AxisType is used both to build the choices and to
 * turn a chosen string back into a value. EndEdit sets the axis on every listed series. It logs
 * one usage entry only when at least one chosen axis differs from that series' current axis.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
using BelreVo.Platform.Application.ICS.General.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    internal class YAxisTabViewModel : ViewModelBase, ITabViewModel
    {
        public string Name => ChartOptionsDialogResources.YAxisSettings;

        private static readonly IDictionary<string, AxisType> StringToAxisType;

        /// <summary>
        /// Runs once per type. ToDictionary throws if two AxisType values share a display
        /// description, since the descriptions are the keys.
        /// </summary>
        static YAxisTabViewModel()
        {
            var values = Enum.GetValues(typeof(AxisType)) as IList<AxisType>;

            if (values == null)
            {
                throw new InvalidOperationException("Could not access AxisType enums");
            }
            

            StringToAxisType = values.ToDictionary(a => a.GetDisplayDescription());
        }


        readonly SeriesListViewModel<AxisType> _seriesListViewModel;
        public SeriesListViewModel<AxisType> SeriesListViewModel => _seriesListViewModel;

        internal YAxisTabViewModel(ChartProxy chartProxy, IServiceProvider provider)
            :base(provider)
        {
            // Only series that support a Y axis appear in the list.
            Func<SeriesProxy, bool> seriesFilterPredicate = series => series.SeriesMenuInfo.SupportsYAxis;

            // Offers every axis except AXIS_AUTO, which is kept only for series whose chart type
            // can use an automatic axis.
            Func<SeriesProxy, IEnumerable<string>> seriesSelectionOptions = series =>
                (from keyValPair in StringToAxisType
                    where keyValPair.Value != AxisType.AXIS_AUTO || (keyValPair.Value == AxisType.AXIS_AUTO && series.ChartTypeBehavior.CanUseAutoAxis)
                    select keyValPair).ToDictionary(pair => pair.Key, pair => pair.Value).Keys;

            // Rows show the current axis through GetDisplayDescription, the same text used as map
            // keys, so EndEdit's lookup finds it.
            _seriesListViewModel = new SeriesListViewModel<AxisType>(
                chartProxy,
                seriesFilterPredicate,
                seriesSelectionOptions,
                ICS_Series.AxisPropertyName,
                IcsApplicationStrings.YAxis,
                t => t.GetDisplayDescription(),
                provider);

        }

        public void BeginEdit()
        {
        }

        public void EndEdit()
        {
            bool axisWasUpdated = false;
             
            foreach (var pair in SeriesListViewModel.ProxyToListEntry)
            {
                // Looks up the chosen string; a string missing from the map throws
                // KeyNotFoundException.
                var newAxis = StringToAxisType[pair.Value.SelectedOption];

                if (pair.Key.Axis != newAxis)
                {
                    axisWasUpdated = true;
                }

                // Called for every series, even when its axis is unchanged.
                pair.Key.SetAxisAsync(newAxis);
            }

            if (axisWasUpdated)
            {
                LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new
                {
                    source = "chartOptions",
                });
            }
        }

        public void CancelEdit()
        {
        }
    }
}
