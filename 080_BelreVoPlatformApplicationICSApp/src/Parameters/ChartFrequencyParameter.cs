/*
 * Exposes a chart's price frequency as an application parameter that follows the chart model until
 * IgnoreModel is called. Two weak bindings feed it: the model's frequency sets Frequency, and the
 * model's IsEmpty flag sets IsActive to its inverse. Both pass through the same ignore-model gate.
 * ApplyCoreAsync sends Frequency to the chart when it is non-null and differs from the chart's
 * current frequency.
 */
namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;
    using Core;
    using General;
    using log4net;
    using Model;
    using Model.Proxies;

    /// <summary>
    /// Control the price frequency of a chart.
    /// </summary>
    public class ChartFrequencyParameter : ChartParameter, IModelEventIgnorable
    {
        private static ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor(@"chart.frequency", ParameterScope.Chart, ParameterResources.ChartFrequency_Name);
        private static readonly ILog Log = LogManager.GetLogger(typeof(ChartFrequencyParameter));
        private FrequencySetting _frequency;
        /// <summary>
        /// Latch set by IgnoreModel; nothing in this class resets it.
        /// </summary>
        private bool _isIgnoringModel;

        /// <summary>
        /// Gets the descriptor for the frequency parameter.
        /// </summary>
        public static new ApplicationParameterDescriptor Descriptor
        {
            get { return _descriptor; }
        }

        /// <summary>
        /// Gets or sets the frequency setting to use.
        /// </summary>
        public FrequencySetting Frequency
        {
            get { return _frequency; }
            set { SetProperty(ref _frequency, value); }
        }

        public ChartFrequencyParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            // An empty chart leaves the parameter inactive: IsEmpty true gives IsActive false, and
            // false gives true.
            Chart.WeakBind(this, c => c.IsEmpty, SetIsActiveIfNotIgnoringModel);
            Chart.WeakBind(this, c => c.Frequency, SetFrequencyIfNotIgnoringModel);
        }


        protected override System.Threading.Tasks.Task ApplyCoreAsync()
        {
            if (this.Frequency == null)
            {
                Log.Error(@"Attempted to apply null frequency");
                return Tasks.NoOp;
            }

            // Compared with the == operator rather than Equals, so the result depends on how
            // FrequencySetting defines ==.
            if (this.Frequency == Chart.Frequency)
            {
                Log.Info(@"Attempted to apply frequency without actually changing it");
                return Tasks.NoOp;
            }

            // Logs only the setting's Id; the null check above guarantees that Frequency is set
            // here.
            Log.InfoFormat(@"Apply frequency value; setting to '{0}'", this.Frequency.Id);
            return Chart.SetFrequencyAsync(this.Frequency);
        }

        #region IModelEventIgnorable Members

        /// <summary>
        /// Checked on every callback, so once the latch is set both bindings remain attached but
        /// change nothing.
        /// </summary>
        private void InvokeIfNotIgnoringModel(Action action)
        {
            if (IsIgnoringModel)
                return;

            action();
        }

        private void SetFrequencyIfNotIgnoringModel(FrequencySetting freq)
        {
            InvokeIfNotIgnoringModel(() => this.Frequency = freq);
        }

        private void SetIsActiveIfNotIgnoringModel(bool isEmpty)
        {
            InvokeIfNotIgnoringModel(() => IsActive = !isEmpty);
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
