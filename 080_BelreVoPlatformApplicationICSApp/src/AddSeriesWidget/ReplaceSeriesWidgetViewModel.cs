/*
 * Replaces an existing series or series group on a plot with a series chosen from the browser or
 * from the series lookup dialog. The series constructor binds the target's chart-type behavior,
 * which limits the browser to allowable replacements, and binds its frequency; the group
 * constructor binds each member's frequency once the group has loaded. AddSeriesAsync,
 * OpenSeriesLookup and GetRelevantFrequency branch on which target is set. The lookup path fetches
 * an adapter for the ticker and shows the dialog on the UI thread. It then marks new items as
 * updated and applies the result.
 */
#region using statements

using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.General;
using SeriesBehavior = BelreVo.Platform.Application.ICS.General.ChartTypeBehavior.SeriesBehavior;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Service;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

#endregion using statements

namespace BelreVo.Platform.Application.ICS.Application.AddSeriesWidget
{
    public class ReplaceSeriesWidgetViewModel : AddSeriesWidgetViewModel
    {
        private readonly PlotProxy _Plot;
        /// <summary>
        /// _Series is set only by the series constructor and _Group only by the group constructor,
        /// each after a null check, so exactly one of them is non-null for any instance.
        /// </summary>
        private readonly SeriesProxy _Series;
        private readonly SeriesGroupProxy _Group;

        /// <summary>
        /// Bound to the series' ChartTypeBehavior property; only the series constructor assigns it,
        /// so it stays null for a group target.
        /// </summary>
        private readonly BoundProperty<SeriesBehavior> _ChartTypeOptions;

        public ReplaceSeriesWidgetViewModel(IServiceProvider services, ChartProxy chart, PlotProxy plot, SeriesProxy series)
            : base(services, chart, plot)
        {
            if (series == null)
            {
                throw new ArgumentNullException("series");
            }

            // Reapplies the browser filter whenever the target's chart-type behavior changes.
            _ChartTypeOptions = this.BindProperty<SeriesBehavior>("ChartTypeBehavior", series);
            _ChartTypeOptions.ValueChanged += (_, __) => {
                this.OnChartTypeOptionsChange();
            };

            // The bound value may not be loaded yet, so the filter is first applied on the UI
            // thread once initialization finishes; if that task faults or is cancelled,
            // OnlyOnRanToCompletion skips the call.
            services.GetService<ICoordinator>()
                .ContinueOnUI(_ChartTypeOptions.EnsureInitializedAsync(), this.OnChartTypeOptionsChange, TaskContinuationOptions.OnlyOnRanToCompletion);

            // The binding name joins the frequency property name with the series name, so each
            // series gets its own binding; any frequency change recomputes the relevant frequency.
            this.BindProperty<FrequencySetting>(SeriesProxy.FrequencyPropertyName + series.Name, series, SeriesProxy.FrequencyPropertyName).ValueChanged += (_, __) => {
                this.RecomputeRelevantFrequency();
            };

            _Plot = plot;
            _Series = series;
        }

        /// <summary>
        /// Sets the browser's subset and the lookup permission from the same AllowableReplacements
        /// object, so both stay in step; it expects _ChartTypeOptions to be set, which only the
        /// series constructor does.
        /// </summary>
        private void OnChartTypeOptionsChange()
        {
            this.SeriesBrowserVM.SeriesSubset = _ChartTypeOptions.Value.AllowableReplacements;

            this.CanUseSeriesLookup = _ChartTypeOptions.Value.AllowableReplacements.CanUseSeriesLookup;
        }

        /// <summary>
        /// Uses the target series' own frequency unless that series defers to the chart; a group
        /// target, where _Series is null, always gets the chart frequency. For example, a series
        /// set to ChartFrequency returns Chart.Frequency.
        /// </summary>
        protected override FrequencySetting GetRelevantFrequency()
        {
            if (_Series != null && _Series.Frequency != FrequencySetting.ChartFrequency)
            {
                return _Series.Frequency;
            }
            else
            {
                return this.Chart.Frequency;
            }
        }

        /// <summary>
        /// Group members are only known after the group has loaded, so their frequency bindings are
        /// added in a UI continuation that runs only on successful initialization.
        /// </summary>
        public ReplaceSeriesWidgetViewModel(IServiceProvider services, ChartProxy chart, PlotProxy plot, SeriesGroupProxy seriesGroup)
            : base(services, chart, plot)
        {
            if (seriesGroup == null)
            {
                throw new ArgumentNullException("seriesGroup");
            }

            _Plot = plot;
            _Group = seriesGroup;

            services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(seriesGroup.EnsureInitializedAsync(), () => {
                // Null members are skipped; each remaining member gets its own binding keyed by
                // its name.
                foreach (var item in seriesGroup.Series.WhereNotNull())
                {
                    this.BindProperty<FrequencySetting>(SeriesProxy.FrequencyPropertyName + item.Name, item, SeriesProxy.FrequencyPropertyName).ValueChanged += (_, __) => {
                        this.RecomputeRelevantFrequency();
                    };
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Chooses between an in-place swap and delete-then-add. seriesId counts as multi-behavior
        /// only when the library resolves it to a group with more than one series; for example, a
        /// group of three gives true, while a plain id or a one-series group gives false.
        /// </summary>
        protected override Task AddSeriesAsync(string seriesId)
        {
            SeriesBehaviorGroup seriesGroup = null;
            bool groupHasMultipleBehaviors = false;

            var library = this.Services.GetServiceOrThrow<ISeriesLibrary>();
            if (library.TryGetSeriesGroup(seriesId, out seriesGroup))
            {
                groupHasMultipleBehaviors = seriesGroup.Series.Count() > 1;
            }

            // Any group target, or a replacement with several series, takes the delete-then-add
            // path, removing whichever of _Group or _Series is set.
            if (_Group != null || groupHasMultipleBehaviors)
            {
                // Can't swap a series for a series group; group must be removed first.
                return (_Group == null ? _Plot.DeleteSeriesAsync(_Series) : _Plot.DeleteSeriesGroupAsync(_Group)).Then( () => {
                    // Runs only after the delete task, through Then, so the new series is added
                    // once the old one is gone.
                    return _Plot.AddSeriesAsync(seriesId);
                } );
            }
            else
            {
                // Single series for single series: swap in place with no extra identifiers,
                // passing the library to resolve seriesId.
                return _Plot.ReplaceSeriesAsync(_Series, seriesId, Enumerable.Empty<String>(), library);
            }
        }
        /// <summary>
        /// Routes to the single-series or group lookup depending on which target was set.
        /// </summary>
        protected override void OpenSeriesLookup(string plotName, string ticker, bool addedToNewPlot)
        {
            if (_Series != null)
            {
                this.DoSeriesLookup(plotName, ticker, addedToNewPlot);
            }
            else if (_Group != null)
            {
                this.DoSeriesLookupSeriesGroup(plotName, ticker, addedToNewPlot);
            }
        }
        #region helper methods

        /// <summary>
        /// Fetches the adapter for the target series and ticker, then shows the lookup dialog with
        /// it on the UI thread. A successful dialog returns JSON that replaces the adapter; its new
        /// items are marked as updated and passed to ProcessReplaceWithSL. If the dialog does not
        /// succeed and the lookup was opened for a newly added plot, the chart's last plot is
        /// deleted.
        /// </summary>
        private void DoSeriesLookup(string plotName, string ticker, bool addedToNewPlot)
        {
            Action<ICS_Adapter> response = (adapter) => {
                var launchSuccess = this.Services.GetService<IDialogServices>().LaunchSeriesLookUpDialog(adapter);
                if (launchSuccess.Status == IcsServiceStatus.Success)
                {
                    adapter = ICS_Adapter.FromJson(launchSuccess.Value);

                    foreach (var item in adapter.DataItems)
                    {
                        // Turns SS_NEW into SS_UPDATED before processing; ProcessReplaceWithSL
                        // treats both states alike.
                        if (item.State == ICS_Adapter.Data.SeriesState.SS_NEW)
                        {
                            item.State = ICS_Adapter.Data.SeriesState.SS_UPDATED;
                        }
                    }

                    ProcessReplaceWithSL(adapter);
                }
                else if (addedToNewPlot)
                {
                    Chart.DeletePlotAsync(Chart.PlotProxies.Last());
                }
            };

            this.Services.GetService<ICoordinator>().ContinueOnUI(_Series.RequestSeriesAdapterAsync(ticker), response, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Applies the dialog result through the entry whose Name matches the target series;
        /// without such an entry nothing happens. That entry's state picks the source: SS_NEW or
        /// SS_UPDATED builds from the entry itself, SS_UPDATED_SL builds from another entry, and
        /// any other state only shows a message.
        /// </summary>
        private void ProcessReplaceWithSL(ICS_Adapter SLresult)
        {
            var item = SLresult.DataItems.FirstOrDefault(data => data.Name == _Series.Name);
            if (item == null) return;

            switch (item.State)
            {
                case ICS_Adapter.Data.SeriesState.SS_NEW:
                case ICS_Adapter.Data.SeriesState.SS_UPDATED:
                    {
                        // Builds a date-indexed float series from the entry's description,
                        // formula, ticker and fiscal flags, then takes its frequency as the
                        // default.
                        var series = this.Services.GetServiceOrThrow<ISeriesLibrary>()
                            .CreateDateValueSeries("ICS Series", item.Description, item.Formula, string.Empty, item.NeedsTicker, item.SupportsFiscal,
                                DataType.Float, DataType.Date);

                        series.DefaultFrequency = item.Frequency;

                        // The target is replaced by the new series wrapped in a SeriesInfo, with
                        // an empty identifier list.
                        var IDs = new List<string>();
                        var categoryInfo = new SeriesInfo(series);

                        _Plot.ReplaceSeriesAsync(_Series, categoryInfo, IDs);

                        break;
                    }
                case ICS_Adapter.Data.SeriesState.SS_UPDATED_SL:
                    {
                        // The replacement is the first entry other than the target that also has
                        // SS_UPDATED_SL.
                        var item2 = SLresult.DataItems.FirstOrDefault(data => data.Name != _Series.Name && data.State == ICS_Adapter.Data.SeriesState.SS_UPDATED_SL);

                        if (item2 == null)
                        {
                            //-- there was no replacement item selected (an interrim addition used to get back to the series)
                            this.Services.GetService<IDialogServices>().LaunchInformationDialog("No replacement series selected.");
                            break;
                        }

                        //Show popup if more than one series selected
                        if (SLresult.DataItems.Count() > 2)
                        {
                            // More than two items means the target plus at least two others; with
                            // three items the warning shows and the first matching entry is still
                            // used.
                            this.Services.GetService<IDialogServices>().LaunchInformationDialog("Multiple series detected; only one series can be used as a replacement.\nThe first series will be used as the replacement and the other series will be discarded.");
                        }

                        var series = this.Services.GetServiceOrThrow<ISeriesLibrary>()
                            .CreateDateValueSeries("ICS Series", item2.Description, item2.Formula, string.Empty, item2.NeedsTicker, item2.SupportsFiscal,
                                DataType.Float, DataType.Date);

                        series.DefaultFrequency = item2.Frequency;

                        var identifiers = new List<string>();
                        var categoryInfo = new SeriesInfo(series);

                        _Plot.ReplaceSeriesAsync(_Series, categoryInfo, identifiers);

                        break;
                    }
                default:
                    {
                        this.Services.GetService<IDialogServices>().LaunchInformationDialog("Replacement target not removed or replaced.");
                        break;
                    }
            }
        }

        /// <summary>
        /// Same dialog flow as DoSeriesLookup, but for the group target; the parsed adapter goes
        /// whole to Chart.ProcessAdapterAsync with the plot name instead of a single-series
        /// replacement.
        /// </summary>
        private void DoSeriesLookupSeriesGroup(string plotname, string ticker, bool addedToNewPlot)
        {
            Action<ICS_Adapter> response = (adapter) => {
                var launchSuccess = this.Services.GetService<IDialogServices>().LaunchSeriesLookUpDialog(adapter);
                if (launchSuccess.Status == IcsServiceStatus.Success)
                {
                    adapter = ICS_Adapter.FromJson(launchSuccess.Value);

                    foreach (var item in adapter.DataItems)
                    {
                        if (item.State == ICS_Adapter.Data.SeriesState.SS_NEW)
                        {
                            item.State = ICS_Adapter.Data.SeriesState.SS_UPDATED;
                        }
                    }

                    Chart.ProcessAdapterAsync(plotname, adapter);
                }
                else if (addedToNewPlot)
                {
                    Chart.DeletePlotAsync(Chart.PlotProxies.Last());
                }
            };

            // Requests the group's adapter for the ticker; the response runs only if that request
            // completes successfully.
            this.Services.GetService<ICoordinator>().ContinueOnUI(_Group.RequestSeriesGroupAdapterAsync(ticker), response, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        #endregion helper methods
    }
}
