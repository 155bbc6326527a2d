/*
 * Series-level frequency selector built from a unit and an interval, validated against the chart's
 * date range and chart type behavior. Changing the unit recomputes the smallest valid interval and
 * raises the current interval to it if it is lower. The unit list always starts with
 * ChartFrequency, hides fiscal units unless the series supports them, and keeps only units whose
 * largest interval is valid. Apply logs usage and sends the unit and interval to the series as one
 * frequency setting.
 */
using BelreVo.Platform.Application.ICS.Application.Frequency;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
namespace BelreVo.Platform.Application.ICS.Application.Frequency
{
    public sealed class SeriesFrequencySelectorViewModel : FrequencySelectorViewModel<SeriesProxy>
    {
        #region Constructors
        public SeriesFrequencySelectorViewModel(SeriesProxy series, ChartProxy chart, IServiceProvider services)
            : base(chart, series, services)
        {
        }
        #endregion

        #region Overriding/Polymorphic Methods
        protected override void OnSelectedFrequencyUnitChange()
        {
            // Base handling runs first, then MinInterval is computed for the new unit, then the
            // interval is clamped up to it.
            base.OnSelectedFrequencyUnitChange();

            this.ComputeAndSetMinInterval();

            if (this.FrequencyInterval < this.MinInterval)
            {
                this.SetFrequencyInterval(this.MinInterval);
            }
        }

        /// <summary>
        /// ChartFrequency is the fallback for a series rather than a concrete frequency.
        /// </summary>
        protected override FrequencySetting FailbackFrequency => FrequencySetting.ChartFrequency;
        #endregion

        #region Methods
        private void ComputeAndSetMinInterval()
        {
            // A missing or historical unit has no interval constraint, so the minimum is 1.
            if (this.SelectedFrequencyUnit == null || this.SelectedFrequencyUnit.Type == FrequencyType.Historical)
            {
                this.MinInterval = 1;
                return;
            }

            int minInterval = 1;
            // Returns the first valid interval below MaxInterval; with MaxInterval 5 and only 3
            // valid, the result is 3, and if none of 1 to 4 is valid it stops at 5 without
            // checking it.
            for (; minInterval < this.SelectedFrequencyUnit.MaxInterval; ++minInterval)
            {
                FrequencySetting freq = FrequencySetting.GetOrCreate(this.SelectedFrequencyUnit, minInterval);
                if (this.FrequencyService.IsFrequencyValid(freq, this.DateRange, this._chart.ChartTypeBehavior))
                {
                    break;
                }
            }

            this.MinInterval = minInterval;
        }

        protected override IEnumerable<FrequencyUnit> ComputeAvailableFrequencyUnits()
        {
            bool showFiscal = this.TargetObject.SeriesMenuInfo.SupportsFiscal;
            List<FrequencyUnit> frequencyUnits = new List<FrequencyUnit>();

            if (this._chart.ChartTypeBehavior == null)
            {
                return frequencyUnits;
            }

            // ChartFrequency is added first and is not itself validated.
            frequencyUnits.Add(FrequencyUnit.ChartFrequency);

            var unfilteredFrequencies = showFiscal ? this._chart.ChartTypeBehavior.GetDefaultFrequencyUnits() : this._chart.ChartTypeBehavior.GetDefaultFrequencyUnits().Where((freq) => !freq.IsFiscal);

            foreach (FrequencyUnit unit in unfilteredFrequencies)
            {
                FrequencySetting maxFreq = FrequencySetting.GetOrCreate(unit, unit.MaxInterval);
                // A unit is offered only when its largest interval passes validation for the
                // current date range.
                if (this.FrequencyService.IsFrequencyValid(maxFreq, this.DateRange, this._chart.ChartTypeBehavior))
                {
                    frequencyUnits.Add(unit);
                }
            }

            return frequencyUnits;
        }

        public override Task Apply()
        {
            LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new { chartOptions = this.SelectedFrequencyUnit.LogDescription });
            // The setting is obtained through GetOrCreate from the selected unit and current
            // interval.
            return this.TargetObject.SetFrequencyAsync(FrequencySetting.GetOrCreate(this.SelectedFrequencyUnit, this.FrequencyInterval));
        }
        #endregion
    }
}
