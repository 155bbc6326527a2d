using System;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
  /// <summary>
  /// This is a View Model coordinating the views of the chart's date range.
  /// 
  /// Since there is both an Indefinite Period and a Date Range section that need to be coordinated together,
  /// the date range concept needs to live somewhere. This view model exists to do just that.
  /// </summary>
  public class ChartDateRangeViewModel : ObservableBase
  {
    #region Fields

    /// <summary>
    /// The three parameter view models are batched and only pushed to the chart through ApplyAsync.
    /// </summary>
    private readonly IServiceProvider _services;
    private readonly ChartStartDateParameterViewModel _startDateParameter;
    private readonly ChartEndDateParameterViewModel _endDateParameter;
    private readonly ChartFrequencyParameterViewModel _frequencyParameter;
    private readonly ChartDateRangeParameter _dateRangeParameter;
    private readonly ChartBehavior _chartBehavior;

    #endregion

    #region Properties

    /// <summary>
    /// Make this property available because we need to DeafenSelf when we click the ok button of chart options.
    /// </summary>
    public ChartStartDateParameterViewModel StartDateParameter
    {
      get { return _startDateParameter; }
    }

    /// <summary>
    /// Make this property available because we need to DeafenSelf when we click the ok button of chart options.
    /// </summary>
    public ChartEndDateParameterViewModel EndDateParameter
    {
      get { return _endDateParameter; }
    }

    /// <summary>
    /// Make this property available because we need to DeafenSelf when we click the ok button of chart options.
    /// </summary>
    public ChartFrequencyParameterViewModel FrequencyParameter
    {
      get { return _frequencyParameter; }
    }

    #endregion

    #region Construction

    /// <summary>
    /// Creates a new instance of <see cref="ChartDateRangeViewModel" />.
    /// </summary>
    /// <param name="services">The <see cref="IServiceProvider" />.</param>
    /// <param name="chart">The chart we want to configure the dates for.</param>
    public ChartDateRangeViewModel(IServiceProvider services, ChartProxy chart)
    {
      Contract.Requires(services != null);
      Contract.Requires(chart != null);

      _services = services;

      var chartStartDateParam = new ChartStartDateParameter(chart);
      var chartEndDateParam = new ChartEndDateParameter(chart);
      // Worked out before the view models exist, because it sets the fixed-time override on both
      // date selectors below.
      var datesCrossesDayBoundary = DatesCrossesDayBoundary(chartStartDateParam.StartDate, chartEndDateParam.EndDate);

      // Setup the individual parameters.
      _startDateParameter = new ChartStartDateParameterViewModel(services, chartStartDateParam);
      _endDateParameter = new ChartEndDateParameterViewModel(services, chartEndDateParam);
      _frequencyParameter = new ChartFrequencyParameterViewModel(services, new ChartFrequencyParameter(chart));
      _dateRangeParameter = new ChartDateRangeParameter(chart);
      _chartBehavior = chart.ChartTypeBehavior;

      // this property only affects the UI and it depends on both end dates.
      StartDateParameter.DateSelector.SupportsFixedTimeOverride = !datesCrossesDayBoundary;
      EndDateParameter.DateSelector.SupportsFixedTimeOverride = !datesCrossesDayBoundary;

      // Batching keeps each edit from reaching the chart on its own; ApplyAsync validates the
      // range and frequency first.
      StartDateParameter.IsBatchingChanges = true;
      EndDateParameter.IsBatchingChanges = true;
      FrequencyParameter.IsBatchingChanges = true;
      // Any invalid frequency set from the selector runs OnInvalidFrequencySet.
      FrequencyParameter.FrequencySelector.InvalidFrequencySet += delegate { this.OnInvalidFrequencySet(); };

      // Bind to the parameters' property changed events (to surface them in as readable chart parameters)
      // Note that this will also result in all the parameters being applied to the underlying models.
      _startDateParameter.Bind(s => s.StartDate, OnStartDateChanged, true);
      _endDateParameter.Bind(e => e.EndDate, OnEndDateChanged, true);
      _frequencyParameter.Bind(p => p.Frequency, OnFrequencyChanged, true);
    }

    #endregion

    #region Methods
    
    /// <summary>
    /// Every date consumer gets the new frequency so its own handling and the range parameter stay
    /// in step.
    /// </summary>
    private void OnFrequencyChanged(FrequencySetting obj)
    {
      StartDateParameter.ChartFrequency = obj;
      EndDateParameter.ChartFrequency = obj;

      _dateRangeParameter.ChartFrequency = obj;
    }

    private Task CorrectStartDateAsync()
    {
      var endDate = _endDateParameter.EndDate;
      var frequency = _frequencyParameter.Frequency;
      var frequencyService = _services.GetServiceOrThrow<IFrequencyService>();
      var coordinator = _services.GetServiceOrThrow<ICoordinator>();
      var correctStartDate = frequencyService.GetValidStartDateAsync(frequency, endDate);
      // The start date is only replaced on the UI thread and only if the service finished without
      // fault or cancellation.
      return coordinator.ContinueOnUI(correctStartDate, validStartDate => { StartDateParameter.StartDate = validStartDate; }, TaskContinuationOptions.OnlyOnRanToCompletion);
    }

    private Task CorrectFrequencyAsync(DateSpan timeSpan)
    {
      var currentFrequency = _frequencyParameter.Frequency;
      var frequencyService = _services.GetServiceOrThrow<IFrequencyService>();
      var coordinator = _services.GetServiceOrThrow<ICoordinator>();
      var correctFreq = frequencyService.GetCorrectedFrequencyAsync(currentFrequency, timeSpan, FrequencySetting.Automatic, _chartBehavior);
      // The frequency is only replaced if the service finished without fault or cancellation.
      return coordinator.ContinueOnUI(correctFreq, (validFrequency) => { _frequencyParameter.Frequency = validFrequency; }, TaskContinuationOptions.OnlyOnRanToCompletion);
    }

    /// <summary>
    /// This method validates date range with respect to frequency. 
    /// </summary>
    /// <returns>It returns whether or not the start date was valid (i.e., they were far apart enough) true if it was or false if the start date had to be changed.</returns>
    /// <remarks>
    /// This function is used as part of the chart options context,
    /// and to enforce properties that are to be applied on the chart.
    /// </remarks>
    private Task<bool> ValidateDateRangeWithRespectToFrequencyAsync()
    {
      var startDate = _startDateParameter.StartDate;
      var endDate = _endDateParameter.EndDate;
      var proposedfrequency = _frequencyParameter.Frequency;

      var tSpanService = _services.GetServiceOrThrow<IDateResolutionService>();
      var frequencyService = _services.GetServiceOrThrow<IFrequencyService>();

      // Try to get the frequency given the time span.
      var timeSpanTask = tSpanService.ResolveTimeBetweenDatesAsync(startDate, endDate);
      // Checks the chosen frequency against the resolved span between start and end, given the
      // chart behaviour.
      var validFrequencyTask = timeSpanTask.Then(timeSpan => frequencyService.IsFrequencyValidAsync(proposedfrequency, timeSpan, _chartBehavior));
      var coordinator = _services.GetServiceOrThrow<ICoordinator>();
      return validFrequencyTask.Then((isFreqValid) =>
        {
          // An automatic frequency that does not fit is itself corrected and the start date is
          // kept, so the result is true and no warning is sent.
          if (!isFreqValid && proposedfrequency.IsAutomatic())
          {
            // timeSpanTask has finished here because validFrequencyTask was chained on it, so
            // Result does not block.
            return coordinator.ContinueOnUI(CorrectFrequencyAsync(timeSpanTask.Result), () => true, TaskContinuationOptions.OnlyOnRanToCompletion);
          }
          if (!isFreqValid)
          {
            // A fixed frequency the user chose is kept and the start date is moved instead; false
            // later triggers the truncation warning.
            return coordinator.ContinueOnUI(CorrectStartDateAsync(), () => false, TaskContinuationOptions.OnlyOnRanToCompletion);
          }
          return Tasks.FromResult(true);
        });
    }

    /// <summary>
    /// Send a message saying that their StartDate has changed and there were too far apart for what they selected
    /// </summary>
    private Task SendStartDateChangedWarningMessageAsync(bool isStartDateValid)
    {
      // Runs on the UI thread because the messenger recipients show a warning.
      return _services.GetServiceOrThrow<ICoordinator>().ScheduleOnUI(() =>
      {
        if (isStartDateValid)
          return;
        const string title = "Your Selected Start Date Has Changed";
        const string msg = "Your selected start date and end date were too far apart for the given frequency. " +
                           "The date range was truncated to accommodate your selected frequency.";
        var messenger = _services.GetServiceOrThrow<IMessenger>();
        messenger.Send(new StartDateChangedWarningMessage(title, msg));
      }, TaskCreationOptions.None);
    }

    /// <summary>
    /// The model is applied first so any warning comes after the chart holds the corrected range.
    /// </summary>
    private Task ModifyModelAndSendToastAsync(bool isStartDateValid)
    {
      return _dateRangeParameter.ApplyAsync().Then(() => SendStartDateChangedWarningMessageAsync(isStartDateValid));
    }


    /// <summary>
    /// This function applies the date range parameter and validates the frequency.
    /// </summary>
    public Task ApplyAsync()
    {
      // Stops the three parameter view models from reacting while the validated values are written
      // back.
      _startDateParameter.DeafenParameter();
      _endDateParameter.DeafenParameter();
      _frequencyParameter.DeafenParameter();

      // log the dialog change as a custom configuration
      // Category: ChartOps
      // Action: Custom Date Range
      LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.ChartOps, () => new
      {
        chartOptions = "custom"
      });

      // Order matters: validation may change frequency or start date, and only then is the date
      // range applied to the chart.
      return ValidateDateRangeWithRespectToFrequencyAsync().Then(ModifyModelAndSendToastAsync);
    }

    private void OnStartDateChanged(ContextRelativeDate startDate)
    {
      // epxect that the maximum frequency option is calculated on the basis of a time between dates calculation that's done on the DATE portion of the dates.
      // therefore if the fixed time is set, we don't want to bother passing that to that calculation.
      // Note: by itself, this function is not sufficient for updating the frequency drop down when the start date changes, you need to call ValidateDateRangeWithRespectToFrequencyAsync when about to ok with all your changes.
      var oldStartDate = _frequencyParameter.FrequencySelector.DateRangeStart;
      // Updated first so the frequency selector limits its options to the new range.
      _frequencyParameter.FrequencySelector.DateRangeStart = startDate;

      var newStartDate = startDate;
      var endDate = _endDateParameter.EndDate; 

      // set up the UI to indicate if the fixed time override should be avaialble
      var datesCrossesDayBoundary = DatesCrossesDayBoundary(newStartDate, endDate);

      // Across days, both dates drop their time of day, since the fixed-time override is turned
      // off for such ranges.
      if (datesCrossesDayBoundary)
      {
        // force all times to 00:00 since we won't support time-of-day selection when day boundaries are crossed.
        newStartDate = newStartDate.GetDatePortion();
        endDate = endDate.GetDatePortion();
      }
      else
      {
        // Within one day, the end date's fixed-time setting is brought in line with how the start
        // date's changed.
        endDate = FixedTimeBindingHelpers.SyncIsFixedTime(oldStartDate, newStartDate, endDate);
      }

      // The end is set before the start, the same order as in OnEndDateChanged.
      EndDateParameter.DateSelector.SetUserSelectedDateTime(endDate);
      StartDateParameter.DateSelector.SetUserSelectedDateTime(newStartDate);

      // this property only affects the UI and it depends on both date pieces.
      StartDateParameter.DateSelector.SupportsFixedTimeOverride = !datesCrossesDayBoundary;
      EndDateParameter.DateSelector.SupportsFixedTimeOverride = !datesCrossesDayBoundary;

      // Only the date range parameter gets the adjusted pair; the chart sees it only when
      // ApplyAsync applies it.
      _dateRangeParameter.StartDate = newStartDate;
      _dateRangeParameter.EndDate = endDate;
    }

    private void OnEndDateChanged(ContextRelativeDate endDate)
    {
      // epxect that the maximum frequency option is calculated on the basis of a time between dates calculation that's done on the DATE portion of the dates.
      // therefore if the fixed time is set, we don't want to bother passing that to that calculation.
      // Note: by itself, this function is not sufficient for updating the frequency drop down when the start date changes, you need to call ValidateDateRangeWithRespectToFrequencyAsync when about to ok with all your changes.
      
      var originalEndDate = _frequencyParameter.FrequencySelector.DateRangeEnd;
      // Kept before overwriting so the old end can guide syncing the start date's fixed time.
      _frequencyParameter.FrequencySelector.DateRangeEnd = endDate;

      // for notation convenience:
      var newEndDate = endDate;
      var startDate = _startDateParameter.StartDate;

      // set up the UI to indicate if the fixed time override should be avaialble
      var datesCrossesDayBoundary = DatesCrossesDayBoundary(startDate, newEndDate);

      if (datesCrossesDayBoundary)
      {
        // force all types to 00:00 since we won't support time-of-day selection when day boundaries are cross.
        startDate = startDate.GetDatePortion();
        newEndDate = newEndDate.GetDatePortion();
      }
      else
      {
        // Within one day, the start date's fixed-time setting follows the change made to the end.
        startDate = FixedTimeBindingHelpers.SyncIsFixedTime(originalEndDate, newEndDate, startDate);
      }

      EndDateParameter.DateSelector.SetUserSelectedDateTime(newEndDate);
      StartDateParameter.DateSelector.SetUserSelectedDateTime(startDate);

      // this property only affects the UI and it depends on both end dates.
      StartDateParameter.DateSelector.SupportsFixedTimeOverride = !datesCrossesDayBoundary;
      EndDateParameter.DateSelector.SupportsFixedTimeOverride = !datesCrossesDayBoundary;

      // Writes the adjusted pair, which may differ from the one passed in, so both ends stay
      // consistent.
      _dateRangeParameter.StartDate = startDate;
      _dateRangeParameter.EndDate = newEndDate;
    }

    private bool DatesCrossesDayBoundary(ContextRelativeDate startDateTime, ContextRelativeDate endDateTime)
    {
      Contract.Requires(null != startDateTime);
      Contract.Requires(null != endDateTime);
      // Only the date portions are compared, so times of day on the same day never count as
      // crossing.
      var startDate = startDateTime.GetDatePortion();
      var endDate = endDateTime.GetDatePortion();
      // The synchronous resolve is used because this runs inside constructors and change handlers.
      var timeSpan = _services.GetServiceOrThrow<IDateResolutionService>().ResolveTimeBetweenDates(startDate, endDate);
      return timeSpan.CrossesDayBoundary;
    }

    private void OnInvalidFrequencySet()
    {
      // Rebuilds the setting from the selector's current unit and interval, which may not match
      // the parameter's Frequency yet.
      var currFreqType = FrequencySetting.GetOrCreate(_frequencyParameter.FrequencySelector.SelectedFrequencyUnit, _frequencyParameter.FrequencySelector.FrequencyInterval);
      // Only automatic settings are switched to the other auto type; an invalid fixed setting is
      // left for validation on apply.
      if (currFreqType.IsAutomatic())
      {
        var freqSettingType = currFreqType.ToggleAutoType();
        // Unit and interval are written one after the other, so the selector can briefly hold the
        // new unit with the old interval.
        _frequencyParameter.FrequencySelector.SelectedFrequencyUnit = freqSettingType.FreqUnit;
        _frequencyParameter.FrequencySelector.FrequencyInterval = freqSettingType.Interval;
      }
    }
    #endregion
  }
}
