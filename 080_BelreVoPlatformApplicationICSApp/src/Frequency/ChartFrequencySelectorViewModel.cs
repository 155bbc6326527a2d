/*
 * Lets a user pick a frequency unit and interval for a chart, offering units derived from the
 * chart's type behavior and applying the choice to the chart asynchronously. Each change to the
 * unit or the interval is first stored through the base setter. The combined setting is then
 * checked against the date range and the chart type behavior. When the check fails,
 * InvalidFrequencySet is raised, but the new value stays stored. Apply sends the current unit and
 * interval, combined into one FrequencySetting, to the target chart.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.Application.ICS.Application.Frequency
{
    public class ChartFrequencySelectorViewModel : FrequencySelectorViewModel<ChartProxy>
    {
        /// <summary>
        /// Raised with empty arguments after a unit or interval change yields a setting the
        /// frequency service rejects; the setters do not revert, so listeners decide what to do.
        /// </summary>
        public event EventHandler InvalidFrequencySet;
        public ChartFrequencySelectorViewModel(ChartProxy chart, IServiceProvider services)
            : base(chart, chart, services)
        {
        }


        public override int FrequencyInterval
        {
            get => base.FrequencyInterval;
            set
            {
                base.FrequencyInterval = value;
                // Reads both values back through the getters, so the check sees what the base
                // setter actually stored rather than the raw incoming value.
                var selectedFrequencySetting = FrequencySetting.GetOrCreate(SelectedFrequencyUnit, FrequencyInterval);
                if (!FrequencyService.IsFrequencyValid(selectedFrequencySetting, DateRange, _chart.ChartTypeBehavior))
                {
                    RaiseInvalidFrequencySet();
                }
            }
        }


        public override FrequencyUnit SelectedFrequencyUnit
        {
            get => base.SelectedFrequencyUnit;
            set
            {
                base.SelectedFrequencyUnit = value;
                var selectedFrequencySetting = FrequencySetting.GetOrCreate(SelectedFrequencyUnit, FrequencyInterval);
                if (!FrequencyService.IsFrequencyValid(selectedFrequencySetting, DateRange, _chart.ChartTypeBehavior))
                {
                    RaiseInvalidFrequencySet();
                }
            }
        }

        private void RaiseInvalidFrequencySet()
        {
            InvalidFrequencySet?.Invoke(this, EventArgs.Empty);
        }

        protected override FrequencySetting FailbackFrequency => FrequencySetting.Automatic;

        protected override IEnumerable<FrequencyUnit> ComputeAvailableFrequencyUnits()
        {
            // Without a chart type behavior no units are offered, so the list is empty instead of
            // failing.
            return _chart.ChartTypeBehavior != null ?
                       ChartTypeBehaviorUtils.GetDefaultFrequencyUnits(_chart.ChartTypeBehavior) :
                       Enumerable.Empty<FrequencyUnit>();
        }

        public override Task Apply()
        {
            return TargetObject.SetFrequencyAsync(FrequencySetting.GetOrCreate(SelectedFrequencyUnit, FrequencyInterval));
        }
    }
}
