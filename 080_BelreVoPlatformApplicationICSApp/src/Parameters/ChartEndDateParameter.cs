/*
 * Exposes a chart's end date as an application parameter, with the chart's frequency carried
 * alongside it. The parameter mirrors the chart model until it is told to stop. The constructor
 * weakly binds EndDate and ChartFrequency to the model's values. Each incoming value passes
 * through InvokeIfNotIgnoringModel, so once IgnoreModel has been called the parameter keeps the
 * values it holds and model changes no longer overwrite them. ApplyCoreAsync sends EndDate to the
 * chart unless it is null or equal to the chart's current end date.
 */
namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;
    using log4net;
    using Core;
    using Model;
    using Model.Proxies;
    using BelreVo.Platform.Application.ICS.General;

    /// <summary>
    /// Provides control over the end date of a chart.
    /// </summary>
    public class ChartEndDateParameter : ChartParameter, IModelEventIgnorable
    {
        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor(@"chart.enddate", ParameterScope.Chart, ParameterResources.ChartEndDate_Name);
        private static readonly ILog Log = LogManager.GetLogger(typeof(ChartEndDateParameter));
        private ContextRelativeDate _endDate;
        /// <summary>
        /// Holds the chart's frequency for readers of this parameter; ApplyCoreAsync never sends it
        /// back.
        /// </summary>
        private FrequencySetting _frequency;
        /// <summary>
        /// One-way latch: IgnoreModel sets it and nothing in this class clears it.
        /// </summary>
        private bool _isIgnoringModel;

        /// <summary>
        /// Gets the descriptor for the end date parameter
        /// </summary>
        public static new ApplicationParameterDescriptor Descriptor
        {
            get { return _descriptor; }
        }

        /// <summary>
        /// Gets or sets the end date value
        /// </summary>
        public ContextRelativeDate EndDate
        {
            get { return _endDate; }
            set { SetProperty(ref _endDate, value); }
        }

        /// <summary>
        /// Gets or sets the chart frequency.
        /// </summary>
        public FrequencySetting ChartFrequency
        {
            get { return _frequency; }
            set { SetProperty(ref _frequency, value); }
        }

        public ChartEndDateParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            Chart.WeakBind(this, c => c.EndDate, SetEndDateIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.Frequency, SetFrequencyIfNotIgnoringModel);
        }


        protected override System.Threading.Tasks.Task ApplyCoreAsync()
        {
            if (EndDate == null)
            {
                Log.Error(@"Attempted to apply null end date");
                return Tasks.NoOp;
            }

            // Uses ContextRelativeDate.Equals rather than reference equality, so an equal but
            // distinct instance counts as unchanged.
            if (EndDate.Equals(Chart.EndDate))
            {
                Log.Info(@"Attempted to apply end date without actually changing it");
                return Tasks.NoOp;
            }

            Log.InfoFormat(@"Apply end date value; setting to '{0}'", EndDate);
            return Chart.SetEndDateAsync(EndDate);
        }

        #region IModelEventIgnorable Members

        /// <summary>
        /// Shared gate for every model callback. It is checked when each callback runs, so the
        /// bindings stay attached after IgnoreModel but stop having any effect.
        /// </summary>
        private void InvokeIfNotIgnoringModel(Action applicator)
        {
            if (IsIgnoringModel)
                return;

            applicator();
        }

        private void SetFrequencyIfNotIgnoringModel(FrequencySetting freq)
        {
            InvokeIfNotIgnoringModel(() => ChartFrequency = freq);
        }

        private void SetEndDateIfNotIgnoringModel(ContextRelativeDate crd)
        {
            // A null model end date becomes ContextRelativeDate.Default, so the model path never
            // sets EndDate to null. EndDate can still be set to null directly, and ApplyCoreAsync
            // rejects that case.
            var newDateRange = crd ?? ContextRelativeDate.Default;
            InvokeIfNotIgnoringModel(() => EndDate = newDateRange);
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
