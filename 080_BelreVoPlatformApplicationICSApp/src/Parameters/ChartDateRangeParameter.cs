/*
 * A chart parameter that edits start date, end date and frequency together and applies them to the
 * chart in a single call. It stores the three values in child parameters and raises change
 * notifications under its own property names through its wrapper properties. Chart changes flow
 * back in through bindings set up in the constructor, and each passes through a guard that drops
 * it once IgnoreModel has been called. ApplyCoreAsync compares the held values with the chart and
 * sends all three only when at least one differs.
 */
using System;
using System.Windows;
using System.Threading.Tasks;
using System.Diagnostics.Contracts;
using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    public class ChartDateRangeParameter : ChartParameter, IModelEventIgnorable
    {
        /// <summary>
        /// Once true it stays true, since no member of this class resets it; after IgnoreModel the
        /// object keeps whatever values it holds.
        /// </summary>
        private bool _isIgnoringModel;

        private ChartStartDateParameter _startDate;
        private ChartEndDateParameter _endDate;
        private ChartFrequencyParameter _frequency;

        public ContextRelativeDate StartDate
        {
            get
            {
                return _startDate.StartDate;
            }
            // Writes through to the child parameter, then notifies under this object's property
            // name so that bindings on the composite update as well.
            set
            {
                _startDate.StartDate = value;
                OnPropertyChanged("StartDate");
            }
        }

        public ChartEndDateParameter EndDateParameter
        {
            get
            {
                return _endDate;
            }
        }

        public ContextRelativeDate EndDate
        {
            get
            {
                return _endDate.EndDate;
            }
            set
            {
                _endDate.EndDate = value;
                OnPropertyChanged("EndDate");
            }
        }

        public FrequencySetting ChartFrequency
        {
            get
            {
                return _frequency.Frequency;
            }
            set
            {
                _frequency.Frequency = value;
                OnPropertyChanged("ChartFrequency");
            }
        }

        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor("chart.daterange",
            ParameterScope.Chart,
            ParameterResources.ChartDateRange_Name);

        private static readonly ILog Log = LogManager.GetLogger(typeof(ChartStartDateParameter));

        public static ApplicationParameterDescriptor Descriptor
        {
            get
            {
                return _descriptor;
            }
        }

        /// <summary>
        /// Creates its own child parameters for the chart, then binds to the chart's IsEmpty,
        /// StartDate, EndDate and Frequency so that changes to them flow into this object.
        /// </summary>
        public ChartDateRangeParameter(ChartProxy chart) :
            base(_descriptor, chart)
        {
            _startDate = new ChartStartDateParameter(chart);
            _endDate = new ChartEndDateParameter(chart);
            _frequency = new ChartFrequencyParameter(chart);

            Chart.WeakBind(this, c => c.IsEmpty, SetIsActiveIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.StartDate, SetStartDateIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.EndDate, SetEndDateIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.Frequency, SetFrequencyIfNotIgnoringModel);
        }

        /// <summary>
        /// Reuses existing child parameters, so edits made through this object also change those
        /// instances; the chart is taken from the start date parameter.
        /// </summary>
        public ChartDateRangeParameter(ChartStartDateParameter s, ChartEndDateParameter e, ChartFrequencyParameter f) : base(_descriptor, s.Chart)
        {
            _startDate = s;
            _endDate = e;
            _frequency = f;

            Chart.WeakBind(this, c => c.IsEmpty, SetIsActiveIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.StartDate, SetStartDateIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.EndDate, SetEndDateIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.Frequency, SetFrequencyIfNotIgnoringModel);
        }
        private void SetFrequencyIfNotIgnoringModel(FrequencySetting freq)
        {
            InvokeIfNotIgnoringModel(() => ChartFrequency = freq);
        }

        private void SetIsActiveIfNotIgnoringModel(bool isEmpty)
        {
            // An empty chart makes the parameter inactive, and a non-empty chart makes it active
            // again.
            InvokeIfNotIgnoringModel(() => IsActive = !isEmpty);
        }

        private void SetStartDateIfNotIgnoringModel(ContextRelativeDate crd)
        {
            // A null date from the chart is replaced with ContextRelativeDate.Default, so this
            // path never stores null.
            var value = crd ?? ContextRelativeDate.Default;
            InvokeIfNotIgnoringModel(() => StartDate = value);
        }

        private void SetEndDateIfNotIgnoringModel(ContextRelativeDate crd)
        {
            var value = crd ?? ContextRelativeDate.Default;
            InvokeIfNotIgnoringModel(() => EndDate = value);
        }

        /// <summary>
        /// Shared guard for every model callback. The flag is checked when each event arrives, not
        /// when the binding is made.
        /// </summary>
        private void InvokeIfNotIgnoringModel(Action action)
        {
            if (IsIgnoringModel)
            {
                return;
            }

            action();
        }

        public bool IsIgnoringModel
        {
            get
            {
                return _isIgnoringModel;
            }
        }

        public void IgnoreModel()
        {
            _isIgnoringModel = true;
        }

        protected override Task ApplyCoreAsync()
        {
            // For example, if only the frequency differs from the chart, this test fails and all
            // three values are sent together, including the unchanged dates.
            if (StartDate.Equals(Chart.StartDate) && EndDate.Equals(Chart.EndDate) && ChartFrequency.Equals(Chart.Frequency))
            {
                Log.Info("Attempted to apply start date, end date and frequency without actually changing it");
                return Tasks.NoOp;
            }

            Log.InfoFormat("Apply start date value; setting to '{0}'", StartDate);
            Log.InfoFormat("Apply end date value; setting to '{0}'", EndDate);
            Log.InfoFormat("Apply frequency value; setting to '{0}'", ChartFrequency);
            // Uses one combined call rather than applying each child, so the chart receives the
            // new range and frequency at the same time.
            return Chart.SetDateRangeAsync(StartDate, EndDate, ChartFrequency);
        }
    }
}
