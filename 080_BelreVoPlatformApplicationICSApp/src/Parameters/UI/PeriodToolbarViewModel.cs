using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using GalaSoft.MvvmLight.Messaging;
using System.Linq.Expressions;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    /// <summary>
    /// View model for the period toolbar; period, start date and end date are linked, so setting a
    /// period rewrites the start date and may reset the end date.
    /// </summary>
    public class PeriodToolbarViewModel : ParameterViewModel<PeriodToolbarParameter>
    {
        private readonly IServiceProvider _services;
        private readonly Lazy<DateWidgetViewModel> _dateSelector; // This has a significant impact on startup speed, so we defer it
        private readonly IParameterRegistry _registry;

        private bool _supportsIntraday;

        /// <summary>
        /// The start date for the chart
        /// </summary>
        public ContextRelativeDate StartDate
        {
            get { return Parameter.StartDate; }
            set
            {
                Parameter.StartDate = value;
                // Each date change is applied at once unless a batch is in progress, in which case
                // the batch applies it.
                ApplyUnlessBatchingAsync();
            }
        }

        /// <summary>
        /// The end date for the chart
        /// </summary>
        public ContextRelativeDate EndDate
        {
            get { return Parameter.EndDate; }
            set
            {
                Parameter.EndDate = value;
                ApplyUnlessBatchingAsync();
            }
        }

        /// <summary>
        /// Gets or sets the period.
        /// </summary>
        /// <value>The period.</value>
        public Period Period
        {
            // Derived rather than stored: the period is recomputed from the dates, so it turns
            // Custom whenever the dates match no known period.
            get { return StartDateToPeriod(StartDate); }
            // Setting the period works only through the start date; Custom leaves the start date
            // as it is.
            set { StartDate = UpdateStartDateEndDateForPeriod(value); }
        }

        /// <summary>
        /// Gets or sets the chart frequency.
        /// </summary>
        /// <value>The chart frequency.</value>
        public FrequencySetting ChartFrequency
        {
            get { return Parameter.ChartFrequency; }
            // Unlike the date setters this does not trigger an apply.
            set { Parameter.ChartFrequency = value; }
        }

        /// <summary>
        /// Indicates whether the chart supports intraday functionality
        /// </summary>
        public bool SupportsIntraday
        {
            get { return _supportsIntraday; }
            private set { SetProperty(ref _supportsIntraday, value); }
        }

        /// <summary>
        /// Gets the date selector.
        /// </summary>
        /// <value>The date selector.</value>
        public DateWidgetViewModel DateSelector { get { return _dateSelector.Value; } }

        /// <summary>
        /// Selects the custom start date command.
        /// </summary>
        /// <value>The select custom start date command.</value>
        public ICommand SelectCustomStartDateCommand => new StrongRelayCommand(SelectCustomStartDate);

        /// <summary>
        /// Specifies the period set command.
        /// </summary>
        /// <value>The set.</value>
        public ICommand SetPeriodCommand => new StrongRelayCommand<Period>(p => Period = p);

        /// <summary>
        /// Initializes a new instance of the <see cref="PeriodToolbarViewModel"/> class with the given arguments.
        /// </summary>
        /// <param name="services">The services.</param>
        /// <param name="periodToolBar">The start date parameter that this view model is created for.</param>
        public PeriodToolbarViewModel(IServiceProvider services, PeriodToolbarParameter periodToolBar)
          : base(periodToolBar, services.GetServiceOrThrow<IParameterRegistry>())
        {
            _services = services;
            _dateSelector = new Lazy<DateWidgetViewModel>(CreateDateSelector);
            _registry = _services.GetServiceOrThrow<IParameterRegistry>();

            // The parameter's start date is bound to the presenter's private startDate field
            Parameter.ForwardProperty(this, p => p.StartDate, v => v.StartDate, OnPropertyChanged);
            // Period depends on the start date and end date, so a change to either must also raise
            // a change for Period.
            this.ForwardProperty(this, v => v.StartDate, v => v.Period, OnPropertyChanged);

            // The parameter's chart frequency is bound to the presenter's private chart frequency field
            Parameter.ForwardProperty(this, p => p.ChartFrequency, v => v.ChartFrequency, OnPropertyChanged);

            // The parameter's end date is bound to the presenter's private end date field
            Parameter.ForwardProperty(this, p => p.EndDate, v => v.EndDate, OnPropertyChanged);
            this.ForwardProperty(this, v => v.EndDate, v => v.Period, OnPropertyChanged);

            Parameter.Chart.WeakBind(
                this,
                c => c.ChartTypeBehavior,
                behavior =>
                {
                    // Intraday is supported only when the chart's behavior reports an intraday
                    // frequency type; a null behavior means unsupported.
                    this.SupportsIntraday = behavior != null && behavior.SupportedFrequencyType == FrequencyType.Intraday;
                }, true);
        }

        private DateWidgetViewModel CreateDateSelector()
        {
            // Copied into a new list so removals do not alter the shared default dates.
            List<ContextRelativeDate> availableFqlList = new List<ContextRelativeDate>(ContextRelativeDate.DefaultFQLCompatibleDates);

            // Remove unsupported start dates
            availableFqlList.RemoveWhere(crd => crd.DateEnum == ContextRelativeDateEnum.TwoMonthsAgo);
            availableFqlList.RemoveWhere(crd => crd.DateEnum == ContextRelativeDateEnum.TwentyFourWeeksAgo);
            availableFqlList.RemoveWhere(crd => crd.DateEnum == ContextRelativeDateEnum.OneMonthAgo);

            var dateSelector = new DateWidgetViewModel(availableFqlList, Parameter.StartDate, Parameter.ChartFrequency, _services);

            // Reverse-bind SelectedDateTime to the presenter's StartDate
            Parameter.WeakBind(this, p => p.StartDate, s => dateSelector.SetUserSelectedDateTime(s), true);

            // One-way bind to write the selected datetime back when the user changes it
            dateSelector.SelectedDateChanged += (s, e) => StartDate = dateSelector.GetUserSelectedDateTime();

            // One-way bind the frequency to the date selector
            Parameter.WeakBind(
              this,
              p => p.ChartFrequency,
              freq => dateSelector.RelevantFrequency = freq, true);

            return dateSelector;
        }

        /// <summary>
        /// Sends the message to the main window that the chart options dialog should be displayed on its date tab
        /// </summary>
        public void SelectCustomStartDate()
        {
            _services.GetServiceOrThrow<IMessenger>()
              .Send(new ChartOptionsDialogMessage(Parameter.Chart, typeof(DateTabViewModel)));
        }

        /// <summary>
        /// Uses the start date's <see cref="ContextRelativeDate.GetFqlCompliantString"/> function to measure
        /// the period, then returns that value.
        /// If no period matches, or the end date is not the latest date, <see cref="Period.Custom"/> is returned
        /// </summary>
        /// <param name="startDate"></param>
        private Period StartDateToPeriod(ContextRelativeDate startDate)
        {
            // Any end date other than Latest means the range is not a standard trailing period, so
            // it is Custom.
            if (EndDate.DateEnum != ContextRelativeDateEnum.Latest)
                return Period.Custom;

            PeriodData periodData;
            // Lookup is by the start date's FQL string; a start date with no entry gives Custom.
            return (Globals.PeriodStartDateToData.TryGetValue(startDate.GetFqlCompliantString(), out periodData))
              ? periodData.Period : Period.Custom;
        }

        /// <summary>
        /// Uses the given <paramref name="period"/> to measure the start date of that period,
        /// then return that datetime
        /// </summary>
        /// <param name="period"></param>
        private ContextRelativeDate UpdateStartDateEndDateForPeriod(Period period)
        {
            if (period == Period.Custom)
                return StartDate;

            LogUsageUtilities.TryLogAsJsonValue(
              LogUsageUtilities.LogConstants.ChartOps,
              () => new { period = new { source = "toolbar", value = period.ToString() } });

            var stateWrapper = new ControllerStateWrapper(_services.GetServiceOrThrow<State>(), _services.GetServiceOrThrow<IStaticResourceManager>());
            var endDateParameterController = _registry.GetController(Parameter.EndDateParameter);
            // When no controller exists for the end date parameter, the user cannot change it, so
            // a period button that should reset the end date must do it here.
            if (stateWrapper.PeriodButtonResetsEndDateToLatest && endDateParameterController == null)
            {
                // end date is read-only, so we need to set it behind the scenes
                EndDate = new ContextRelativeDate(ContextRelativeDateEnum.Latest);
            }

            // Throws if the period has no entry in PeriodDataDictionary; Custom is returned early
            // above.
            return new ContextRelativeDate(Globals.PeriodDataDictionary[period].StartDate);
        }

        /// <summary>
        /// Deafens the parameter's model updates, in the case that this view model will be re-used
        /// and doesn't necessarily get GC'ed
        /// </summary>
        public void DeafenParameter()
        {
            // Stops the parameter reacting to model updates so a reused view model does not keep
            // acting on the chart.
            this.Parameter.IgnoreModel();
        }
    }
}
