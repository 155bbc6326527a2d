/*
 * Exposes a chart's start date as an application parameter. It also carries the chart's frequency
 * and an activity flag driven by whether the chart is empty. Three weak bindings in the
 * constructor feed StartDate, ChartFrequency and IsActive from the model. Each binding goes
 * through InvokeIfNotIgnoringModel, so a call to IgnoreModel freezes these values against later
 * model changes. ApplyCoreAsync sends StartDate to the chart unless it is null or Equals the
 * chart's current start date.
 */
namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;
    using log4net;
    using Core;
    using Model;
    using Model.Proxies;
    using General;

    /// <summary>
    /// Provides control over the start date of a chart.
    /// </summary>
    public class ChartStartDateParameter : ChartParameter, IModelEventIgnorable
    {
        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor(@"chart.startdate", ParameterScope.Chart, ParameterResources.ChartStartDate_Name);
        private static readonly ILog Log = LogManager.GetLogger(typeof(ChartStartDateParameter));
        private ContextRelativeDate _startDate;
        /// <summary>
        /// Mirrored from the model for readers of this parameter; it is never applied back to the
        /// chart.
        /// </summary>
        private FrequencySetting _frequency;
        /// <summary>
        /// One-way latch set by IgnoreModel and never cleared here.
        /// </summary>
        private bool _isIgnoringModel;

        /// <summary>
        /// Gets the descriptor for the date parameter
        /// </summary>
        public static new ApplicationParameterDescriptor Descriptor
        {
            get { return _descriptor; }
        }

        /// <summary>
        /// Gets or sets the start date value
        /// </summary>
        public ContextRelativeDate StartDate
        {
            get { return _startDate; }
            set { SetProperty(ref _startDate, value); }
        }

        /// <summary>
        /// Gets or sets the chart frequency.
        /// </summary>
        public FrequencySetting ChartFrequency
        {
            get { return _frequency; }
            set { SetProperty(ref _frequency, value); }
        }

        public ChartStartDateParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            // IsActive becomes the inverse of IsEmpty, so an empty chart deactivates the start
            // date control.
            Chart.WeakBind(this, c => c.IsEmpty, SetIsActiveIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.StartDate, SetStartDateIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.Frequency, SetFrequencyIfNotIgnoringModel);
        }


        protected override System.Threading.Tasks.Task ApplyCoreAsync()
        {
            if (StartDate == null)
            {
                Log.Error(@"Attempted to apply null start date");
                return Tasks.NoOp;
            }

            // Value comparison through Equals, so a distinct but equal ContextRelativeDate is
            // treated as no change.
            if (StartDate.Equals(Chart.StartDate))
            {
                Log.Info(@"Attempted to apply start date without actually changing it");
                return Tasks.NoOp;
            }

            Log.InfoFormat(@"Apply start date value; setting to '{0}'", StartDate);
            return Chart.SetStartDateAsync(StartDate);
        }

        #region IModelEventIgnorable Members

        /// <summary>
        /// Gate shared by all three model callbacks, checked each time a callback runs, not when it
        /// is bound.
        /// </summary>
        private void InvokeIfNotIgnoringModel(Action action)
        {
            if (IsIgnoringModel)
                return;

            action();
        }

        private void SetFrequencyIfNotIgnoringModel(FrequencySetting freq)
        {
            InvokeIfNotIgnoringModel(() => ChartFrequency = freq);
        }

        private void SetIsActiveIfNotIgnoringModel(bool isEmpty)
        {
            InvokeIfNotIgnoringModel(() => IsActive = !isEmpty);
        }

        private void SetStartDateIfNotIgnoringModel(ContextRelativeDate crd)
        {
            // A null model start date is replaced with ContextRelativeDate.Default, so the model
            // path never leaves StartDate null; a null set directly is still rejected by
            // ApplyCoreAsync.
            var newDateRange = crd ?? ContextRelativeDate.Default;
            InvokeIfNotIgnoringModel(() => StartDate = newDateRange);
        }

        /// <summary>
        /// Is the <see cref="IModelEventIgnorable"/> currently ignoring model events?
        /// </summary>
        public bool IsIgnoringModel
        {
            get { return _isIgnoringModel; }
        }

        /// <summary>
        /// After this method is called all model events are ignored.
        /// </summary>
        public void IgnoreModel()
        {
            _isIgnoringModel = true;
        }

        #endregion
    }
}
