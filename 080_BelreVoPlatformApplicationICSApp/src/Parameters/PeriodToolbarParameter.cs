/*
 * Toolbar chart parameter that holds start date, end date and frequency, mirrors chart changes
 * into them, and applies only the date period back to the chart. Child parameters store the
 * values, and wrapper properties raise notifications under their own names. Model callbacks pass
 * through a guard that IgnoreModel switches off. Frequency is tracked and notified but takes no
 * part in ApplyCoreAsync.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    public class PeriodToolbarParameter : ChartParameter, IModelEventIgnorable
    {
        /// <summary>
        /// Set once by IgnoreModel and never cleared by this class; after that, chart changes no
        /// longer update the values.
        /// </summary>
        private bool _isIgnoringModel;

        private ChartStartDateParameter _startDate;
        private ChartEndDateParameter _endDate;
        private ChartFrequencyParameter _frequency;

        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor("chart.periodtoolbar",
            ParameterScope.Chart,
            ParameterResources.ChartPeriodToolbar_Name);

        private static readonly ILog Log = LogManager.GetLogger(typeof(ChartStartDateParameter));

        public static ApplicationParameterDescriptor Descriptor
        {
            get
            {
                return _descriptor;
            }
        }

        public ContextRelativeDate StartDate
        {
            get
            {
                return _startDate.StartDate;
            }
            set
            {
                // Stores the value in the child parameter, then notifies under StartDate for
                // listeners on this object.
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


        /// <summary>
        /// Builds separate child parameters for the same chart and binds to four chart properties;
        /// the ignore flag filters each callback.
        /// </summary>
        public PeriodToolbarParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            _startDate = new ChartStartDateParameter(chart);
            _endDate = new ChartEndDateParameter(chart);
            _frequency = new ChartFrequencyParameter(chart);

            Chart.WeakBind(this, c => c.IsEmpty, SetIsActiveIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.StartDate, SetStartDateIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.EndDate, SetEndDateIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.Frequency, SetFrequencyIfNotIgnoringModel);
        }
        protected override Task ApplyCoreAsync()
        {
            // A null start or end date is logged as an error, and nothing is sent to the chart.
            if (StartDate == null)
            {
                Log.Error("Attempted to apply null start date");
                return Tasks.NoOp;
            }

            if (EndDate == null)
            {
                Log.Error("Attempted to apply null end date");
                return Tasks.NoOp;
            }

            // Frequency is not compared here. If only ChartFrequency differs from the chart, this
            // returns the no-op task and nothing is applied.
            if (StartDate.Equals(Chart.StartDate) && EndDate.Equals(Chart.EndDate))
            {
                Log.Info("Attempted to apply start date and end date without actually changing it");
                return Tasks.NoOp;
            }

            Log.InfoFormat("Apply start date value; setting to '{0}'", StartDate);
            Log.InfoFormat("Apply end date value; setting to '{0}'", EndDate);
            // Sends both dates in one call; the frequency held here is not passed.
            return Chart.SetPeriodAsync(StartDate, EndDate);
        }

        private void InvokeIfNotIgnoringModel(Action action)
        {
            if (IsIgnoringModel)
            {
                return;
            }

            action();
        }

        private void SetFrequencyIfNotIgnoringModel(FrequencySetting freq)
        {
            InvokeIfNotIgnoringModel(() => ChartFrequency = freq);
        }

        private void SetIsActiveIfNotIgnoringModel(bool isEmpty)
        {
            // The parameter stays active while the chart has content; an empty chart clears
            // IsActive.
            InvokeIfNotIgnoringModel(() => IsActive = !isEmpty);
        }

        private void SetStartDateIfNotIgnoringModel(ContextRelativeDate crd)
        {
            // A null from the chart becomes ContextRelativeDate.Default, so model updates do not
            // store null through this path.
            var value = crd ?? ContextRelativeDate.Default;
            InvokeIfNotIgnoringModel(() => StartDate = value);
        }

        private void SetEndDateIfNotIgnoringModel(ContextRelativeDate crd)
        {
            var value = crd ?? ContextRelativeDate.Default;
            InvokeIfNotIgnoringModel(() => EndDate = value);
        }

        public bool IsIgnoringModel
        {
            get
            {
                return _isIgnoringModel;
            }
        }

        /// <summary>
        /// One-way switch. Call it before making edits that later chart events must not overwrite.
        /// </summary>
        public void IgnoreModel()
        {
            _isIgnoringModel = true;
        }
    }
}
