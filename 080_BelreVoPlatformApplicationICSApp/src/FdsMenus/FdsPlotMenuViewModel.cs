/*
 * Builds the right-click context menu for one plot of a chart by writing entries into a
 * MenuGenerator. Two values are bound to properties of the plot proxy and stay current: a
 * per-series menu collection and the set of selected annotation ids. A call that names a series,
 * or passes a series proxy, hands off to that series' menu. A call with no name builds plot-level
 * sections chosen by the chart type, then optional chart-type-editing entries and a Chart Options
 * entry. Menu entry actions start asynchronous operations on the chart or plot proxies, or send
 * messenger messages that open dialogs.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Messaging;
using BelreVo.Platform.Application.ICS.Application.AlvatecMenus;
using static BelreVo.Platform.Application.ICS.Application.AlvatecMenus.SharedMenuGenerators;

namespace BelreVo.Platform.Application.ICS.Application.FdsMenus
{
    /// <summary>
    /// FdsPlotMenuViewModel is a forwarding layer that takes in a PlotProxy
    /// and provides a utility method to generate the right-click menu for a plot.
    /// </summary>
    partial class FdsPlotMenuViewModel : ViewModelBase
    {
        private readonly PlotProxy _plotProx;
        private readonly ChartProxy _chartProx;
        /// <summary>
        /// Holds one FdsSeriesMenuViewModel per SeriesProxy in the plot's series property, each
        /// built by SeriesMenuFromProxy.
        /// </summary>
        private readonly TransformedCollectionProperty<SeriesProxy, FdsSeriesMenuViewModel> _seriesMenus;
        /// <summary>
        /// Ids of the annotations currently selected on the plot; they set the toggle state of the
        /// annotation entries and the logged on/off value.
        /// </summary>
        private readonly BoundProperty<HashSet<int>> _annotationMenuInfo;
        internal IEnumerable<FdsSeriesMenuViewModel> SeriesMenus { get { return _seriesMenus.Value; } }
        private IEnumerable<int> AnnotationMenuInfo { get { return _annotationMenuInfo.Value; } }
        public string PlotName { get { return _plotProx.PlotName; } }

        /// <summary>
        /// Both proxies are checked before the bindings are made, because the bindings read
        /// _plotProx and the series factory reads both fields.
        /// </summary>
        internal FdsPlotMenuViewModel(PlotProxy plotProx, ChartProxy chartProx, IServiceProvider services)
            : base(services)
        {
            if (plotProx == null)
            {
                throw new ArgumentNullException("plotProx");
            }
            if (chartProx == null)
            {
                throw new ArgumentNullException("chartProx");
            }
            _plotProx = plotProx;
            _chartProx = chartProx;
            // The field assignments above must come first, because SeriesMenuFromProxy passes
            // _plotProx and _chartProx to every series menu it creates.
            _seriesMenus = this.TransformCollection<SeriesProxy, FdsSeriesMenuViewModel>(PlotProxy.SeriesPropertyName, _plotProx, SeriesMenuFromProxy);
            _annotationMenuInfo = this.BindProperty<HashSet<int>>(PlotProxy.AnnotationMenuInfoPropertyName, _plotProx);
        }

        /// <summary>
        /// Builds a new series menu view model for the given proxy instead of searching
        /// SeriesMenus, so the proxy does not have to be in the bound collection; returns true
        /// unconditionally.
        /// </summary>
        public virtual bool AppendIntoGenerator(MenuGenerator generator, SeriesProxy seriesProxy)
        {
            SeriesMenuFromProxy(seriesProxy).AppendIntoGenerator(generator);
            return true;
        }

        /// <summary>
        /// With a non-empty name, the first series menu whose SeriesName matches exactly handles
        /// the call; if none matches, it returns false and the generator is left untouched. A null
        /// or empty name builds the plot-level menu and returns true.
        /// </summary>
        public virtual bool AppendIntoGenerator(MenuGenerator generator, string seriesName)
        {
            if (!string.IsNullOrEmpty(seriesName))
            {
                var seriesMenu = SeriesMenus.FirstOrDefault(sm => sm.SeriesName == seriesName);
                if (seriesMenu == null)
                {
                    return false;
                }
                seriesMenu.AppendIntoGenerator(generator);
                return true;
            }

            // A chart type that is not price-backed, spread or yield curve gets no type-specific
            // section, but still gets the editing entries and Chart Options.
            if (_chartProx.ChartType.IsPriceChartBacked())
            {
                AppendPriceChartPlotMenu(generator);
            }
            else if (_chartProx.ChartType == ChartType.SPREAD)
            {
                AppendSpreadChartPlotMenu(generator);
            }
            else if (_chartProx.ChartType == ChartType.YIELD_CURVE)
            {
                AppendYieldChartPlotMenu(generator);
            }


            if (EnvironmentFlag.ChartTypeEditingModeEnabled)
            {
                AppendInChartTypeEditingMenu(generator);
            }

            // The messenger is resolved while the menu is built and captured by the entry action.
            var msger = Services.GetService<IMessenger>();
            generator.AddEntry(new MenuEntry(
                    "Chart Options...",
                    FdsChartResources.ChartOptions,
                    info => msger.Send(new ChartOptionsDialogMessage(_chartProx, t => true))));

            return true;
        }

        /// <summary>
        /// Order of the price-chart menu: Add Series submenu (only when the plot can add series),
        /// annotations, separator, dates, separator, Plots submenu.
        /// </summary>
        private void AppendPriceChartPlotMenu(MenuGenerator generator)
        {
            if (_plotProx.ChartTypeBehavior.CanAddSeries)
            {
                generator.OpenSubmenu("Add Series", FdsChartResources.AddSeries);
                SharedMenuGenerators.AddSeriesMenuHelper(
                    generator,
                    AppendInSeriesEntry,
                    _plotProx.ChartTypeBehavior.SupportedSeries,
                    Services,
                    _chartProx.Frequency);

                // The lookup entry is placed after a separator inside the Add Series submenu,
                // which is why CloseSubmenu comes after it.
                if (_plotProx.ChartTypeBehavior.SupportedSeries.CanUseSeriesLookup)
                {
                    generator.AddSeparator();
                    SharedMenuGenerators.SeriesLookupEntry(
                        generator,
                        Services.GetServiceOrThrow<IDialogServices>(),
                        _chartProx,
                        _plotProx.PlotName);
                }

                generator.CloseSubmenu();
            }

            var staticManager = Services.GetServiceOrThrow<IStaticResourceManager>();
            // The helper receives the selected ids and the plot-to-path map, and it calls
            // GenerateAnnotationEntry back to create each annotation entry.
            SharedMenuGenerators.AnnotationsMenuHelper(
                generator,
                AnnotationMenuInfo,
                staticManager.AnnotationList.plotToPath,
                GenerateAnnotationEntry,
                _chartProx.Frequency);

            generator.AddSeparator();
            AppendInPeriodMenu(generator);
            generator.AddSeparator();

            // Plots menu
            generator.OpenSubmenu("Plots", FdsChartResources.Plots);
            foreach (MenuEntry entry in PlotMenuOptions)
            {
                generator.AddEntry(entry);
            }
            generator.CloseSubmenu();
        }

        /// <summary>
        /// Uses the same annotation and date sections as the price chart, without the Add Series
        /// and Plots submenus.
        /// </summary>
        private void AppendSpreadChartPlotMenu(MenuGenerator generator)
        {
            var staticManager = Services.GetServiceOrThrow<IStaticResourceManager>();
            SharedMenuGenerators.AnnotationsMenuHelper(
                generator,
                AnnotationMenuInfo,
                staticManager.AnnotationList.plotToPath,
                GenerateAnnotationEntry,
                _chartProx.Frequency);

            generator.AddSeparator();
            AppendInPeriodMenu(generator);
            generator.AddSeparator();
        }

        private void AppendYieldChartPlotMenu(MenuGenerator generator)
        {
        }

        /// <summary>
        /// Two modes. If the parameter registry returns a controller for the chart's start-date
        /// parameter, the method adds one entry that opens that controller's editor and stops
        /// there. Otherwise it builds a Dates submenu of preset periods with Custom as the last
        /// entry.
        /// </summary>
        private void AppendInPeriodMenu(MenuGenerator generator)
        {
            var paramRegistry = Services.GetServiceOrThrow<IParameterRegistry>();
            var startDateParam = new ChartStartDateParameter(_chartProx);
            var startDateController = paramRegistry.GetController(startDateParam);
            Period nearestPeriod;
            if (startDateController != null)
            {
                // Custom Start Date
                string optionName = string.Format(FdsChartResources.Dates, startDateController.Name);
                string menuName = string.Format(FdsChartResources.Dates, startDateController.Name);

                generator.AddEntry(new MenuEntry(
                    optionName,
                    menuName,
                    info =>
                        {
                            startDateController.Edit(startDateParam.Identifier);
                        }));

                // No further options
                return;
            }

            // nearestPeriod marks which entry shows as current. It stays Custom unless the end
            // date is Latest and a preset's StartDate equals the chart's start-date string exactly
            // under ordinal comparison; with a fixed end date even a matching start date leaves
            // Custom. When several presets match, the first in dictionary enumeration order wins.
            nearestPeriod = Period.Custom;
            if(_chartProx.EndDate.DateEnum == ContextRelativeDateEnum.Latest)
            {
                List<KeyValuePair<Period, PeriodData>> matchedPeriods
                    = Globals.PeriodDataDictionary
                        .Where(k => k.Value.StartDate != null && k.Value.StartDate.Equals(_chartProx.StartDate.GetFqlCompliantString(), StringComparison.Ordinal))
                        .ToList();
                if (matchedPeriods.Any())
                {
                    nearestPeriod = matchedPeriods.First().Key;
                }
            }

            // Date Menu
            generator.OpenSubmenu("Dates", FdsChartResources.Date);
            // Custom is skipped here so that it can be added last, with an action of its own.
            foreach (Period menuPeriod in PeriodMenuOptions.Where(t => t != Period.Custom))
            {
                // Each preset logs the chosen period under ChartOps and then starts SetPeriodAsync
                // without awaiting it.
                generator.AddEntry(SharedMenuGenerators.GeneratePeriodMenuEntry(nearestPeriod, menuPeriod, period =>
                {
                    LogUsageUtilities.TryLogAsJsonValue(
                        LogUsageUtilities.LogConstants.ChartOps,
                        () => new
                        {
                            rightClick = period.ToString()
                        });
                    _chartProx.SetPeriodAsync(period);
                }));
            }

            // The Custom entry ignores its period argument and opens the chart options dialog on
            // its date tab.
            Action<Period> launchPeriodUi = period =>
                {
                    var msger = Services.GetService<IMessenger>();
                    var msg = new ChartOptionsDialogMessage(_chartProx, typeof (DateTabViewModel));
                    msger.Send(msg);
                };
            generator.AddEntry(SharedMenuGenerators.GeneratePeriodMenuEntry(nearestPeriod, Period.Custom, launchPeriodUi));
            generator.CloseSubmenu();
        }

        /// <summary>
        /// Callback for AddSeriesMenuHelper. Each supported series group becomes an entry, with its
        /// description as both arguments, and the entry adds a series of that group id to this
        /// plot.
        /// </summary>
        private void AppendInSeriesEntry(MenuGenerator generator, SeriesBehaviorGroup seriesGroup)
        {
            generator.AddEntry(new MenuEntry(
                seriesGroup.Description,
                seriesGroup.Description,
                _ => _plotProx.AddSeriesAsync(seriesGroup.Id)));
        }

        /// <summary>
        /// Runs only when chart-type editing mode is on; the two dialog entries sit between
        /// separators.
        /// </summary>
        private void AppendInChartTypeEditingMenu(MenuGenerator generator)
        {
            string switchPlotTypeString = (_plotProx.PlotName + " " + FdsChartResources.ChartTypeOptions);
            string switchSeriesDefaultsPlotTypeString = (_plotProx.PlotName + " " + FdsChartResources.SeriesChartTypeOptionsDefaults);

            // The behavior collection is taken when the menu is built, while the dialog service is
            // resolved only when an entry is clicked.
            var chartTypeDefCollection = Services.GetServiceOrThrow<IStaticResourceManager>().ChartTypeBehaviors;

            generator.AddSeparator();

            generator.AddEntry(new MenuEntry(
                switchPlotTypeString,
                switchPlotTypeString,
                info => Services.GetServiceOrThrow<IDialogServices>().LaunchEditPlotChartTypeOptions(_plotProx)));

            generator.AddEntry(new MenuEntry(
                switchSeriesDefaultsPlotTypeString,
                switchSeriesDefaultsPlotTypeString,
                info => Services.GetServiceOrThrow<IDialogServices>().LaunchEditSpecificPlotsSeriesChartTypeOptionsDefaults(chartTypeDefCollection, _chartProx.ChartTypeBehaviorKey, _plotProx)));

            generator.AddSeparator();
        }

        /// <summary>
        /// Makes one toggleable entry for annotId. Its display text comes from the friendly-name
        /// table, and it is shown as On when the id is among selectedAnnotations.
        /// </summary>
        private void GenerateAnnotationEntry(MenuGenerator generator, IEnumerable<int> selectedAnnotations, int annotId)
        {
            var staticManager = Services.GetServiceOrThrow<IStaticResourceManager>();
            string annotation = staticManager.AnnotationList.toFriendly[annotId];
            generator.AddEntry(new MenuEntry(
                annotation,
                annotation,
                info =>
                    {
                        // The arguments are resolved on click, from the selected set captured at
                        // build time.
                        List<string> args = SharedMenuGenerators.GetAnnotationArgs(annotId, selectedAnnotations, Services);
                        _chartProx.HandleAnnotationAsync(new SelectedAnnotation(annotId, args, Services.GetServiceOrThrow<IStaticResourceManager>()), _plotProx.PlotName);
                        
                        LogUsageUtilities.TryLogAsJsonValue(
                            LogUsageUtilities.LogConstants.PlotOps,
                            () => new
                                      {
                                          event_name = new string(annotation.Where(c => !char.IsWhiteSpace(c)).ToArray()),
                                          event_value = !selectedAnnotations.Contains(annotId)
                                      });
                    },
                ToggleType.CanToggle,
                selectedAnnotations.Contains(annotId) ? IsToggled.On : IsToggled.Off));
        }

        /// <summary>
        /// Creates a new view model on each call and passes this view model in as its parent.
        /// </summary>
        private FdsSeriesMenuViewModel SeriesMenuFromProxy(SeriesProxy serProx)
        {
            return new FdsSeriesMenuViewModel(serProx, _plotProx, _chartProx, this, Services);
        }

        internal IEnumerable<MenuEntry> PlotMenuOptions
        {
            get
            {
                // The list is rebuilt on every get, so it reflects the current series and
                // behaviors each time the menu opens.
                ICollection<MenuEntry> optionsCollection = new Collection<MenuEntry>();

                // Only allow "Clear Plot" option when every series in the plot can be removed.
                if (_plotProx.Series.All(ser => ser.ChartTypeBehavior.CanBeRemoved && ser.SeriesMenuInfo.SupportsRemove))
                {
                    optionsCollection.Add(
                        new MenuEntry(
                            "Clear Plot",
                            FdsChartResources.ClearPlot,
                            info => _chartProx.ClearPlotAsync(_plotProx)));
                }

                // Delete Plot depends on the plot's own behavior, while Insert Plot depends on the
                // chart's behavior.
                if (_plotProx.ChartTypeBehavior.CanBeRemoved)
                {
                    optionsCollection.Add(
                        new MenuEntry(
                            "Delete Plot", 
                            FdsChartResources.DeletePlot,
                            info => _chartProx.DeletePlotAsync(_plotProx)));
                }
                if (_chartProx.ChartTypeBehavior.CanAddPlots)
                {
                    optionsCollection.Add(
                        new MenuEntry(
                            "Insert Plot", 
                            FdsChartResources.InsertPlot,
                            info => _chartProx.InsertAfterPlotAsync(_plotProx)));
                }
                // Size All Plots Equally is added without any condition, so the Plots submenu is
                // never empty.
                optionsCollection.Add(
                    new MenuEntry(
                        "Size All Plots Equally",
                        FdsChartResources.SizeAllPlotsEqually,
                        info => _chartProx.SizePlotsEquallyAsync()));

                return optionsCollection;
            }
        }
    }
}
