/*
 * Builds the right-click context menu for a single chart series. AppendIntoGenerator combines the
 * series' bound SeriesMenuInfo flags with the plot's and chart's ChartTypeBehavior capabilities,
 * then writes entries into a MenuGenerator in a fixed order, pairing each OpenSubmenu with a
 * CloseSubmenu. Each entry holds a lambda that runs later, on click. Most of these call un-awaited
 * async methods on the series, plot or chart proxies, send ChartOptionsDialogMessage through the
 * messenger, or launch dialogs. Transformation entries walk a nested RightClickTransformation
 * dictionary recursively. Their results are applied by rewriting the plot's adapter data items and
 * handing the adapter back to the chart proxy.
 */
#region Usings

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.Frequency;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.EaTorvozoService;
using BelreVo.Platform.Application.ICS.General.Resources;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;
using BelreVo.Platform.Application.ICS.Linq;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.EaTransformation;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.Utilities;
using GalaSoft.MvvmLight.Messaging;
using Period = BelreVo.Platform.Application.ICS.General.Period;
using BelreVo.Platform.Application.ICS.Application.AlvatecMenus;
using static BelreVo.Platform.Application.ICS.Application.AlvatecMenus.SharedMenuGenerators;

#endregion

namespace BelreVo.Platform.Application.ICS.Application.FdsMenus {
	[SuppressMessage("Microsoft.Design", "CA1001:TypesThatOwnDisposableFieldsShouldBeDisposable", Justification = "This type does not own the 'BoundPropertys'. Disposing this class doesn't accomplish anything.")]
	internal partial class FdsSeriesMenuViewModel : ViewModelBase {
		#region Fields and Auto Properties

		/// <summary>
		/// Returns the name captured once in the constructor, so a later change to the proxy's Name
		/// is not seen here; AppendInCompsMenu uses this value for comp removal.
		/// </summary>
		public string SeriesName => _seriesName;
		private readonly SeriesProxy _seriesProx;
		private readonly PlotProxy _plotProx;
		private readonly ChartProxy _chartProx;
		private readonly FdsPlotMenuViewModel _plotParentViewModel;

		private readonly IChartWrapper _chartWrapper;

		private readonly QuickFrequencyViewModel _frequencySelectorViewModel;

		private readonly BoundProperty<SeriesMenuInfo> _seriesMenuInfo;
		private readonly BoundProperty<HashSet<int>> _annotationMenuInfo;
		private readonly string _seriesName;

		/// <summary>
		/// Creates a new array on every access; the order here is the order of entries in the
		/// Currency submenu, and the "Other..." toggle is computed against this same list.
		/// </summary>
		private IEnumerable<string> CurrencyMenuOptions => new[]
		{
		CurrencyTools.CurrNameChartCurrency,
		CurrencyTools.CurrNameLocal,
		CurrencyTools.CurrNameUSDollar,
		CurrencyTools.CurrNameEuro,
		CurrencyTools.CurrNameJapaneseYen,
		CurrencyTools.CurrNameSwissFranc,
		CurrencyTools.CurrNameBritishPound,
		CurrencyTools.CurrNameAustralianDollar,
		CurrencyTools.CurrNameCanadianDollar
	};

		private SeriesMenuInfo SeriesMenuInfo => _seriesMenuInfo.Value;

		/// <summary>
		/// All three levels must agree: the series info, the plot behavior and the chart behavior;
		/// any one false hides the whole Add Series submenu.
		/// </summary>
		private bool SupportsAddSeries => SeriesMenuInfo.SupportsAddSeries && _plotProx.ChartTypeBehavior.CanAddSeries && _chartProx.ChartTypeBehavior.CanAddSeries;
		/// <summary>
		/// Duplicate additionally needs the plot to accept new series and the chart type to be
		/// price-chart backed, since the copy is added to the chart.
		/// </summary>
		private bool SupportsDuplicate => SeriesMenuInfo.SupportsDuplicate && _plotProx.ChartTypeBehavior.CanAddSeries && _chartProx.ChartType.IsPriceChartBacked();
		private bool SupportsRemove => SeriesMenuInfo.SupportsRemove && _seriesProx.ChartTypeBehavior.CanBeRemoved;
		private bool IsCompSeries => SeriesMenuInfo.IsCompSeries;
		private bool IsDrawingTool => SeriesMenuInfo.IsDrawingTool;
		/// <summary>
		/// The annotation gate checks the chart's frequency, while the submenu contents are built
		/// with the series' own frequency in AppendInAnnotationsMenu.
		/// </summary>
		private bool SupportsAnnotation => SeriesMenuInfo.SupportsAnnotation && _chartProx.Frequency.SupportsAnnotations();

		private bool IsAuditable => SeriesMenuInfo.IsAuditable;

		private bool SupportsCurrency => SeriesMenuInfo.SupportsChangeCurrency;

		private bool SupportsDrawStyle => SeriesMenuInfo.SuportsDrawStyle;

		private bool SupportsFrequency => SeriesMenuInfo.SuportsFrequency;

		private bool SupportsYAxis => SeriesMenuInfo.SupportsYAxis;

		private string GroupName => SeriesMenuInfo.GroupName;

		private bool SupportsPeriod => SeriesMenuInfo.SupportsPeriod;

		private bool SupportsCreateTimeSeries => SeriesMenuInfo.SupportsCreateTimeSeries;

		private bool SupportsTransformations => SeriesMenuInfo.SupportsTransformations;

		/// <summary>
		/// Recomputed on every access: builds the chart's comparison-identifier parameter and asks
		/// the registry for its controller. A non-null controller means the parameter manages
		/// comps, and both Remove paths then withhold their comp removal entries.
		/// </summary>
		private bool IsComparisonIdParameterControlled {
			get {
				var comparisonIdParameter = new ComparisonIdentifierParameter(_chartProx);
				var paramRegistry = Services.GetServiceOrThrow<IParameterRegistry>();
				var paramController = paramRegistry.GetController(comparisonIdParameter);
				return paramController != null; // if servce populated with a controller => comparison parameter management is enabled
			}
		}

		private bool SupportsParallelCopy => SeriesMenuInfo.SupportsParallelCopy;

		private bool SupportsStretch => SeriesMenuInfo.SupportsStrech;

		private bool IsExtended => SeriesMenuInfo.SupportsStrech;

		private bool SupportsRemovalTool => SeriesMenuInfo.SupportsRemoveTool;

		private string SingleToolName => SeriesMenuInfo.SingleToolName;

		private string PluralToolName => SeriesMenuInfo.PluralToolName;

		private IEnumerable<int> AnnotationMenuInfo => _annotationMenuInfo.Value;

		// Comp Info
		internal string SeriesCurrency => SeriesMenuInfo.CurrencySetting;

		private string SeriesId => SeriesMenuInfo.SeriesId;

		// Load/Adm Info
		private FrequencySetting Frequency => SeriesMenuInfo.Frequency;

		private bool SupportsFiscal => SeriesMenuInfo.SupportsFiscal;

		private AxisType YAxis => SeriesMenuInfo.YAxis;
		#endregion

		#region Initialization

		/// <summary>
		/// Only the proxies and parent are null-checked; _chartWrapper comes from GetService and is
		/// null when no IChartWrapper is registered, and it is only dereferenced when the Draw
		/// Style submenu is built.
		/// </summary>
		internal FdsSeriesMenuViewModel(SeriesProxy seriesProx, PlotProxy plotProx, ChartProxy chartProx, FdsPlotMenuViewModel parent, IServiceProvider services)
			: base(services) {
			if ( seriesProx == null ) {
				throw new ArgumentNullException("seriesProx");
			}
			if ( plotProx == null ) {
				throw new ArgumentNullException("plotProx");
			}
			if ( chartProx == null ) {
				throw new ArgumentNullException("chartProx");
			}
			if ( parent == null ) {
				throw new ArgumentNullException("parent");
			}

			_seriesProx = seriesProx;
			_plotProx = plotProx;
			_chartProx = chartProx;
			_chartWrapper = Services.GetService<IChartWrapper>();
			_plotParentViewModel = parent;

			//Required Service
			_frequencySelectorViewModel = QuickFrequencyViewModel.CreateForSeries(_seriesProx, _chartProx, Services);

			//Bound Properties
			_seriesMenuInfo = BindProperty<SeriesMenuInfo>(SeriesProxy.SeriesMenuInfoPropertyName, _seriesProx);
			_annotationMenuInfo = BindProperty<HashSet<int>>(SeriesProxy.AnnotationMenuInfoPropertyName, _seriesProx);
			// A string snapshot taken once; SeriesName and the transformation code that names the
			// processed series both use this value rather than the proxy's current Name.
			_seriesName = _seriesProx.Name;

		}

		#endregion

		#region Appending Menu Entries

		// Yield Curve History
		private void HandleYieldCurveTimeSeries(FDSChartMenuInfo eventArgs) {
			// Args must hold at least five elements, because index 4 carries the curve point
			// index; with, for example, four args, or a non-integer at index 4, the click does
			// nothing.
			if ( eventArgs.Args.Length < 5 ) {
				return;
			}
			int pointIndex;
			if ( !Int32.TryParse(eventArgs.Args[4], out pointIndex) ) {
				return;
			}
			// The cast relies on the chart proxy being a YieldCurveChartProxy; this handler is
			// only wired when SupportsCreateTimeSeries holds for the series.
			Task<string> identifierTask = ((YieldCurveChartProxy)_chartProx).GetTimeSeriesIdentifierAsync(_seriesProx, pointIndex);
			ICoordinator coordinator = Services.GetServiceOrThrow<ICoordinator>();
			// The outer continuation uses OnlyOnRanToCompletion, so a faulted or cancelled
			// identifier lookup silently does nothing and leaves the UI enabled.
			coordinator.ContinueOnUI<string>(identifierTask, ticker => {
				ISymbolService symbolService = Services.GetServiceOrThrow<ISymbolService>();
				// The UI is disabled before the new tab and document are created and re-enabled
				// in the inner continuations, whether NewDocumentAsync succeeds, faults or is
				// cancelled.
				Services.GetServiceOrThrow<BindableInstancePropertiesService>().DisableUI();
				// The looked-up ticker is set as both identifier lists for price charts before the
				// tab and document are created, so the lookup result is in place when
				// NewDocumentAsync runs.
				symbolService.SetTravellingIdentifiers(ChartType.PRICE, new IdentifiersState(new[] { ticker }, new[] { ticker }));
				IChartTabService tabService = Services.GetServiceOrThrow<IChartTabService>();
				IChartTab tab = tabService.CreateTab();
				tabService.Activate(tab);
				// The document is opened into the current tab, which at this point is the tab just
				// created and activated above.
				Task<bool> documentTask = Services.GetServiceOrThrow<IChartsServices>().NewDocumentAsync(String.Empty, ChartType.PRICE, false, NewTabOptions.CurrentTab);
				coordinator.ContinueOnUI(documentTask, () => {
					ChartProxy currentChart = Services.GetServiceOrThrow<IChartingApplication>().ShellViewModel.ChartApplication.Engine.CurrentChartProxy;
					// The "Yield to Maturity" series goes onto the first plot only when the new
					// chart has plots; the add call is not awaited, so UI re-enabling does not
					// wait for it.
					if ( currentChart.PlotProxies != null && currentChart.PlotProxies.Any() ) {
						currentChart.PlotProxies.First().AddSeriesAsync("Yield to Maturity");
					}
					Services.GetServiceOrThrow<BindableInstancePropertiesService>().EnableUI();
				}, TaskContinuationOptions.OnlyOnRanToCompletion);
				coordinator.ContinueOnUI(documentTask, () => Services.GetServiceOrThrow<BindableInstancePropertiesService>().EnableUI(), TaskContinuationOptions.NotOnRanToCompletion);
			}, TaskContinuationOptions.OnlyOnRanToCompletion);
		}

		/// <summary>
		/// Appends entries in groups. First come actions: add, duplicate, remove, comps, drawing
		/// tools, annotations, transformations, audit and history. A separator follows unless the
		/// series is a drawing tool. Then come settings: currency, draw style, frequency, Y axis
		/// and dates. Last are the plot options, Chart Options and the optional editing entry. Each
		/// helper balances its own OpenSubmenu/CloseSubmenu, so the generator ends at the same
		/// nesting level it started at.
		/// </summary>
		public void AppendIntoGenerator(MenuGenerator generator) {
			// Add Series
			if ( SupportsAddSeries ) {
				generator.OpenSubmenu("Add Series", FdsChartResources.AddSeries);
				SharedMenuGenerators.AddSeriesMenuHelper(generator, AppendInSeriesEntry, _plotProx.ChartTypeBehavior.SupportedSeries, Services, _chartProx.Frequency);
				if ( _plotProx.ChartTypeBehavior.SupportedSeries.CanUseSeriesLookup ) {
					generator.AddSeparator();
					SharedMenuGenerators.SeriesLookupEntry(generator, Services.GetService<IDialogServices>(), _chartProx, _plotProx.PlotName);
				}

				// Valuation lines are offered only inside the Add Series submenu, and only for
				// price charts whose behavior allows them.
				if ( _chartProx is PriceChartProxy && _chartProx.ChartTypeBehavior.CanAddValuationLines ) {
					generator.AddEntry(new MenuEntry("Add Valuation Line", FdsChartResources.AddValuationLine, ((FDSChartMenuInfo _) => _seriesProx.AddValuationLineSeriesAsync())));
				}

				generator.CloseSubmenu();
			}

			// Duplicate
			if ( SupportsDuplicate ) {
				generator.AddEntry(new MenuEntry("Duplicate", FdsChartResources.Duplicate, ((FDSChartMenuInfo _) => {
					LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new {
						rightClick = "rightClick"
					});
					_chartProx.DuplicateSeriesAsync(_seriesProx);
				})));
			}

			// Remove can show up both under group, which triggers the parameterized series removing the group.
			// as well as in the right click menu for the series
			// However - we don't want it to show up at all if the comp ID parameter is controlling the chart.
			if ( SupportsRemove ) {
				// The short-circuit means the registry lookup runs only for comp series. For
				// example, a comp series whose chart has a comparison-parameter controller gets no
				// Remove entry here, while a non-comp series always gets one.
				if ( !IsCompSeries || !IsComparisonIdParameterControlled ) {
					// Remove Series
					generator.AddEntry(new MenuEntry("Remove", FdsChartResources.Remove, ((FDSChartMenuInfo _) => _plotProx.DeleteSeriesAsync(_seriesProx))));

					// Remove Series Group
					if ( String.IsNullOrEmpty(GroupName) == false ) {
						// The group entry deletes the whole SeriesGroup the series belongs to; a
						// null or empty GroupName skips it, so ungrouped series show only the
						// single Remove.
						string removeGroupString = $"Remove {GroupName}";
						string removeGroupDescription = String.Format(FdsChartResources.RemoveGroup, GroupName);
						generator.AddEntry(new MenuEntry(removeGroupString, removeGroupDescription, ((FDSChartMenuInfo _) => _plotProx.DeleteSeriesGroupAsync(_seriesProx.SeriesGroup))));
					}
				}
			}

			// Comp Menu
			if ( IsCompSeries ) {
				// For a comp series on a price chart, this adds a Remove that calls the chart's
				// RemoveCompSeriesAsync, which is separate from the plot-level DeleteSeriesAsync
				// entry above.
				AppendInCompsMenu(generator);
			}

			// Drawing Tool Menu
			if ( IsDrawingTool ) {
				AppendInDrawingToolsMenu(generator);
			}

			// Annotations Menu
			if ( SupportsAnnotation ) {
				AppendInAnnotationsMenu(generator);
			}

			if ( SupportsTransformations ) {
				AppendInTransformationsMenu(generator);
			}

			if ( IsAuditable ) {
				generator.AddEntry(new MenuEntry("Audit", FdsChartResources.Audit, eventArgs => {
					// The metric id is read from the fifth click argument in the same way the
					// history handler reads its point index; fewer args or non-integer text
					// ignores the click.
					if ( eventArgs.Args.Length < 5 ) {
						return;
					}
					int metricId;
					if ( Int32.TryParse(eventArgs.Args[4], out metricId) ) {
						Task<string> linkTask = _seriesProx.GetAuditLinkAsync(metricId);
						// Reading linkTask.Result does not block here, because the continuation
						// runs only after the task ran to completion. A faulted lookup opens
						// nothing, and an empty link or one equal to NA.Val is dropped before
						// Process.Start is called.
						Services.GetService<ICoordinator>().ContinueOnUI(linkTask, () => {
							string link = linkTask.Result;
							if ( String.IsNullOrEmpty(link) ) {
								return;
							}
							if ( NA.Val == link ) {
								return;
							}
							Process.Start(link);
						}, TaskContinuationOptions.OnlyOnRanToCompletion);
					}
				}));
			}

			if ( SupportsCreateTimeSeries ) {
				generator.AddEntry(new MenuEntry("View History", FdsChartResources.ViewHistory, HandleYieldCurveTimeSeries));
			}

			// This separates the action entries above from the settings entries below. Drawing
			// tools skip it, because they show no settings groups after their own entries.
			if ( !IsDrawingTool ) {
				generator.AddSeparator();
			}

			if ( SupportsCurrency ) {
				AppendInSeriesCurrencyMenu(generator);
			}

			if ( SupportsDrawStyle ) {
				AppendInDrawStyleMenu(generator);
			}

			if ( SupportsFrequency ) {
				AppendInFrequencyMenu(generator);
			}

			if ( SupportsYAxis ) {
				AppendInYAxisMenu(generator);
			}

			if ( SupportsPeriod ) {
				// The period defaults to Custom. Only when the chart ends at the last trading
				// record is a named period looked up: the first PeriodDataDictionary entry whose
				// StartDate string equals the chart start's FQL string, compared ordinally. When
				// there is no match, Custom stays checked.
				var period = Period.Custom;
				if ( _chartProx.EndDate.DateEnum == ContextRelativeDateEnum.LastTradingRecord ) {
					List<KeyValuePair<Period, PeriodData>> queryPriodDataEntry = Globals.PeriodDataDictionary
					.Where(k => k.Value.StartDate != null && k.Value.StartDate
					.Equals(_chartProx.StartDate.GetFqlCompliantString(), StringComparison.Ordinal))
					.ToList();
					if ( queryPriodDataEntry.Any() ) {
						period = queryPriodDataEntry.First().Key;
					}
				}
				generator.OpenSubmenu("Dates", FdsChartResources.Date);
				// Custom is excluded here so it can be appended last with a different handler, one
				// that opens the Date tab of the options dialog instead of setting a period.
				foreach ( Period each in PeriodMenuOptions.Where(t => t != Period.Custom) ) {
					generator.AddEntry(SharedMenuGenerators.GeneratePeriodMenuEntry(period, each, per => {
						LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.ChartOps, () => new {
							rightClick = "rightClick",
							period = per.ToString()
						});
						_chartProx.SetPeriodAsync(per);
					}));
				}
				Action<Period> periodClick = per => {
					var periodMessenger = Services.GetService<IMessenger>();
					var message = new ChartOptionsDialogMessage(_chartProx, typeof(DateTabViewModel));
					periodMessenger.Send(message);
				};
				generator.AddEntry(SharedMenuGenerators.GeneratePeriodMenuEntry(period, Period.Custom, periodClick));
				generator.CloseSubmenu();
			}

			// Global Plot Menu Options
			List<MenuEntry> plotOptions = _plotParentViewModel.PlotMenuOptions.ToList();
			// A separator precedes the plot and Chart Options block when draw style, frequency,
			// period or any plot option is present.
			if ( SupportsDrawStyle || SupportsFrequency || plotOptions.Any() || SupportsPeriod ) {
				generator.AddSeparator();
			}

			if ( plotOptions.Any() ) {
				generator.OpenSubmenu("Plots", FdsChartResources.Plots);
				plotOptions.ForEach(generator.AddEntry);
				generator.CloseSubmenu();
			}

			// Resolved when the menu is built and captured by the Chart Options lambda, rather
			// than looked up again on click.
			var messenger = Services.GetService<IMessenger>();
			// Chart Options Dialog
			generator.AddEntry(new MenuEntry("Chart Options...", FdsChartResources.ChartOptions, ((FDSChartMenuInfo _) => {
				messenger.Send(new ChartOptionsDialogMessage(_chartProx, t => true));
			})));

			// ChartType EditingMode menu entry
			if ( EnvironmentFlag.ChartTypeEditingModeEnabled && !IsDrawingTool ) {
				AppendInChartTypeEditingMenu(generator);
			}
		}

		private void AppendInChartTypeEditingMenu(MenuGenerator generator) {
			generator.AddSeparator();
			generator.AddEntry(new MenuEntry("Series ChartType Options", FdsChartResources.SeriesChartTypeOptions,
				((FDSChartMenuInfo _) => Services.GetService<IDialogServices>().LaunchEditSeriesChartTypeOptions(_seriesProx))));
			generator.AddSeparator();
		}

		// Add Series Entry
		private void AppendInSeriesEntry(MenuGenerator generator, SeriesBehaviorGroup seriesGroup) {
			// Callback handed to AddSeriesMenuHelper: one entry per series behavior group, using
			// its description as both label and tooltip and adding through the plot by group Id.
			generator.AddEntry(new MenuEntry(seriesGroup.Description, seriesGroup.Description, ((FDSChartMenuInfo _) => _plotProx.AddSeriesAsync(seriesGroup.Id))));
		}

		// Y-Axis
		private void AppendInYAxisMenu(MenuGenerator generator) {
			// A toggle-group submenu with Left, Right and Hidden entries; Auto is appended only
			// when the series behavior allows automatic axis assignment.
			generator.OpenSubmenu("Y Axis", FdsChartResources.YAxis, true);
			generator.AddEntry(GenerateYAxisMenuEntry(AxisType.AXIS_LEFT));
			generator.AddEntry(GenerateYAxisMenuEntry(AxisType.AXIS_RIGHT));
			generator.AddEntry(GenerateYAxisMenuEntry(AxisType.AXIS_HIDDEN));
			generator.AddEntry(GenerateYAxisMenuEntry(AxisType.AXIS_HIDDEN));

			if ( _seriesProx.ChartTypeBehavior.CanUseAutoAxis ) {
				generator.AddEntry(GenerateYAxisMenuEntry(AxisType.AXIS_AUTO));
			}
			generator.CloseSubmenu();
		}

		/// <summary>
		/// The entry is checked when axis equals the series' current YAxis at build time; the click
		/// logs usage, then calls SetAxisAsync without awaiting it.
		/// </summary>
		private MenuEntry GenerateYAxisMenuEntry(string axisName, AxisType axis) {
			return new MenuEntry(axisName, axisName, ((FDSChartMenuInfo _) => {
				LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new {
					rightClick = "rightClick"
				});
				_seriesProx.SetAxisAsync(axis);
			}), isToggleable: ToggleType.CanToggle, toggleByDefault: YAxis == axis ? IsToggled.On : IsToggled.Off);
		}

		private MenuEntry GenerateYAxisMenuEntry(AxisType axis) {
			// The label is the enum's display description, so the text shown comes from
			// SwpEnumExtensions rather than from resources.
			return GenerateYAxisMenuEntry(SwpEnumExtensions.GetDisplayDescription(axis), axis);
		}

		// Frequency
		private void AppendInFrequencyMenu(MenuGenerator generator) {
			generator.OpenSubmenu("Frequency", FdsChartResources.Frequency, IsToggleGroup: true);
			_frequencySelectorViewModel.OnMenuOpened();
			// Only items whose IsValid holds become entries; invalid frequencies are left out
			// instead of being shown disabled.
			foreach ( FrequencyItemViewModel freqVm in _frequencySelectorViewModel.AvailableFrequencies ) {
				if ( freqVm.IsValid ) {
					generator.AddEntry(GenerateFrequencyMenuEntry(freqVm.Value));
				}
			}
			generator.CloseSubmenu();
		}

		/// <summary>
		/// The checked state compares against SeriesMenuInfo.Frequency at build time; the click
		/// logs the frequency's LogDescription before calling SetFrequencyAsync.
		/// </summary>
		private MenuEntry GenerateFrequencyMenuEntry(FrequencySetting frequency) {
			return new MenuEntry(frequency.DisplayDescription, frequency.DisplayDescription, ((FDSChartMenuInfo _) => {
				LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new {
					rightClick = "rightClick",
					freq = frequency.LogDescription
				});
				_seriesProx.SetFrequencyAsync(frequency);
			}), isToggleable: ToggleType.CanToggle, toggleByDefault: Frequency == frequency ? IsToggled.On : IsToggled.Off);
		}

		// Draw Styles
		private void AppendInDrawStyleMenu(MenuGenerator generator) {
			if ( !_seriesProx.ChartTypeBehavior.CanChangeDrawStyle ) {
				// the chart type does not support drawstyles. So don't create a menu for them
				return;
			}
			// Reads the series' current draw style id from the chart wrapper by series name and
			// resolves its display name. If that name cannot be resolved, no named entry is
			// checked and "More..." is checked instead.
			long drawStyle = _chartWrapper.GetAttribute<long>(_seriesProx.Name, default(BelreVo.Interop.WelleDorUnicode.GetFlags), "DrawStyle");
			string drawStyleName = String.Empty;
			bool drawStyleNameResolved = _chartWrapper.ResolveDrawStyleName(drawStyle, ref drawStyleName);
			generator.OpenSubmenu("Draw Style", FdsChartResources.DrawStyle, IsToggleGroup: true);
			SeriesBehavior series;
			// If SeriesId is not in the series library, or the style names cannot be resolved, the
			// submenu is opened and closed with no entries.
			if ( Services.GetServiceOrThrow<ISeriesLibrary>().TryGetSeries(SeriesId, out series) ) {
				IDictionary<long, string> drawStyleNames = null;
				if ( _chartWrapper.ResolveDrawStyleNames(series.DrawStyleIds, ref drawStyleNames) ) {
					foreach ( KeyValuePair<long, string> each in drawStyleNames ) {
						if ( each.Value != String.Empty ) {
							long key = each.Key;
							string title = each.Value;
							// The click looks the series up by SeriesId on whatever chart is
							// current at click time, not through the captured _seriesProx. key is
							// copied to a local so each lambda sets its own style id.
							var action = new Action<FDSChartMenuInfo>(_ => ServiceProviderExtensions.GetServiceOrThrow<IChartingApplication>(Services).ShellViewModel.ChartApplication.Engine.CurrentChartProxy.GetSeries(SeriesId).SetDrawStyleAsync(key));
							generator.AddEntry(new MenuEntry(
								title, title, action, isToggleable: ToggleType.CanToggle,
								toggleByDefault: drawStyleNameResolved && drawStyleName == title ? IsToggled.On : IsToggled.Off
							));
						}
					}
					// The system entry is keyed by its command string rather than by a local
					// action; it is checked only when the current style had no resolvable name.
					generator.AddEntry(new ALVATECChartSystemMenuEntry("More...", FdsChartResources.More, "SYS_SERIES_DRAWSTYLE", ToggleType.CanToggle, toggleByDefault: drawStyleNameResolved ? IsToggled.Off : IsToggled.On));
				}
			}
			generator.CloseSubmenu();
		}

		// Currency
		private void AppendInSeriesCurrencyMenu(MenuGenerator generator) {
			// Returning before OpenSubmenu leaves no empty Currency submenu behind when the chart
			// type cannot change currency.
			if ( !_seriesProx.ChartTypeBehavior.CanChangeCurrency ) {
				return;
			}
			generator.OpenSubmenu("Currency", FdsChartResources.Currency);
			foreach ( string currencyMenuOption in CurrencyMenuOptions ) {
				generator.AddEntry(GenerateCurrencyEntry(currencyMenuOption));
			}
			// "Other..." is checked when SeriesCurrency equals the code of none of the listed
			// options. For example, a code matching the Euro entry checks Euro and leaves Other
			// unchecked, while an unlisted code checks Other.
			generator.AddEntry(new MenuEntry("Other...", FdsChartResources.Other, (_ => Services.GetService<IMessenger>().Send(new ChartOptionsDialogMessage(_chartProx, typeof(CurrencyTabViewModel)))), isToggleable: ToggleType.CanToggle,
				toggleByDefault: CurrencyMenuOptions.All(cur => CurrencyTools.GetCodeFromName(cur) != SeriesCurrency) ? IsToggled.On : IsToggled.Off));
			generator.CloseSubmenu();
		}

		private MenuEntry GenerateCurrencyEntry(string currencyName) {
			// The code is resolved once at build time; it is used both for the click's
			// CurrencyInfo and for comparing against SeriesCurrency for the checked state.
			string currencyCode = CurrencyTools.GetCodeFromName(currencyName);
			return new MenuEntry(currencyName, currencyName, ((_) => _seriesProx.SetCurrencyAsync(new CurrencyInfo(currencyCode))), isToggleable: ToggleType.CanToggle, toggleByDefault: SeriesCurrency == currencyCode ? IsToggled.On : IsToggled.Off);
		}

		// Annotations
		private void AppendInAnnotationsMenu(MenuGenerator generator) {
			generator.OpenSubmenu("Annotations", FdsChartResources.Annotations);

			IStaticResourceManager manager = Services.GetServiceOrThrow<IStaticResourceManager>();
			// The helper emits one entry per annotation id through GenerateAnnotationEntry,
			// passing the currently selected ids from AnnotationMenuInfo so each entry can show
			// its checked state.
			SharedMenuGenerators.AnnotationsMenuHelper(generator, AnnotationMenuInfo, manager.AnnotationList.seriesToPath, GenerateAnnotationEntry, _seriesProx.Frequency);
			var messenger = Services.GetService<IMessenger>();
			generator.AddEntry(new MenuEntry("Manage...", FdsChartResources.Manage, ((FDSChartMenuInfo _) => {
				messenger.Send(new ChartOptionsDialogMessage(_chartProx, typeof(AnnotationLibraryViewModel)));
			})));

			generator.CloseSubmenu();
		}

		/// <summary>
		/// Requests the plot's adapter and opens the info dialog for this series' formula. If no
		/// data item carries the series name, no dialog is shown.
		/// </summary>
		private void LaunchEconInfoDialog() {
			_chartProx.RequestAdapterAsync(_plotProx.PlotName, String.Empty, adapter => {
				ICS_Adapter.Data seriesData = adapter.DataItems.FirstOrDefault(data => data.Name == _seriesProx.Name);
				if ( seriesData != null ) {
					IDialogServices dialogServices = Services.GetServiceOrThrow<IDialogServices>();
					// DefaultIfEmpty followed by FirstOrDefault yields the first active
					// identifier, or String.Empty when the chart has none.
					string ticker = _chartProx.PrimaryIdentifiersState.ActiveIdentifiers.DefaultIfEmpty(String.Empty).FirstOrDefault();
					dialogServices.LaunchEconInfoDialog(seriesData.Formula, ticker);
				}
			});
		}

		private void LaunchEconTransformationDialog(RightClickTransformation transformation) {
			_chartProx.RequestAdapterAsync(_plotProx.PlotName, String.Empty, adapter => {
				// Every data item in the plot becomes dialog input, not only this series, so the
				// dialog can return replacements for any of them.
				IEnumerable<EaTransformationSeries> seriesList = adapter.DataItems.Select(dataItem => new EaTransformationSeries(dataItem.Formula, dataItem.Name, dataItem.Frequency, dataItem.Description));

				IDialogServices dialogServices = Services.GetServiceOrThrow<IDialogServices>();
				string ticker = _chartProx.PrimaryIdentifiersState.ActiveIdentifiers.DefaultIfEmpty(String.Empty).FirstOrDefault();
				var transformationInput = new EaTransformationDialogJsonObject(_seriesName, seriesList, transformation, _chartProx.StartDate.GetFqlCompliantString(), _chartProx.EndDate.GetFqlCompliantString(), ticker);
				// Only a Success status applies the returned series; any other status leaves the
				// adapter unprocessed.
				EaTransformationDialogResponse response = dialogServices.LaunchTransformationsDialog(transformation, transformationInput);
				if ( response.Status == IcsServiceStatus.Success ) {
					ProcessTransformationResponse(adapter, response.Series);
				}
			});
		}

		private void LaunchEconDialog(RightClickTransformation transformation) {
			// Dialog types other than Transformation and Info do nothing on click.
			if ( transformation.DialogType == TransformationDialogTypes.Transformation ) {
				LaunchEconTransformationDialog(transformation);
			} else if ( transformation.DialogType == TransformationDialogTypes.Info ) {
				LaunchEconInfoDialog();
			}
		}

		/// <summary>
		/// A null rhsSeries means a unary transformation: nothing matches the null name, so
		/// supportingData and its formula are null in the request. The request is executed
		/// synchronously inside the adapter callback.
		/// </summary>
		private void FetchAndApplyTransformation(RightClickTransformation transformation, SeriesProxy rhsSeries = null) {
			_chartProx.RequestAdapterAsync(_plotProx.PlotName, string.Empty, adapter => {
				var targetData = adapter.DataItems.FirstOrDefault(data => data.Name.Equals(_seriesProx.Name));
				var supportingData = adapter.DataItems.FirstOrDefault(data => data.Name.Equals(rhsSeries?.Name));

				var protocolFactory = Services.GetServiceOrThrow<EaServiceTorvozoProtocolFactory>();
				var request = EaServiceTransformationRequest.CreatePostRequest(transformation.Url, targetData.Formula, _seriesProx.GetFullyResolvedFrequency().Id, transformation.Id, transformation.TransformParams, supportingData?.Formula);
				var response = protocolFactory.CreateProtocol<EaServiceTransformationResponse>().Execute(request);

				// The result is applied only when the response carries a non-empty FQL. It keeps
				// the target's name and frequency, and the description falls back to an empty
				// string.
				if ( response?.ResponseData?.Fql?.Length > 0 ) {
					IEnumerable<EaTransformationSeries> seriesList = new List<EaTransformationSeries>()
				{
					new EaTransformationSeries(response.ResponseData.Fql, targetData.Name, targetData.Frequency, response.ResponseData.Description ?? string.Empty)
				};
					ProcessTransformationResponse(adapter, seriesList);
				}
			});
		}

		/// <summary>
		/// All is used only to visit items: its predicate always returns true, so every item is
		/// marked deleted. Items named in seriesList are then switched to updated. For example,
		/// with items A and B and a list holding only A, A becomes SS_UPDATED and B stays
		/// SS_DELETED when the adapter is processed.
		/// </summary>
		private void ProcessTransformationResponse(ICS_Adapter adapter, IEnumerable<EaTransformationSeries> seriesList) {
			adapter.DataItems.All(item => {
				item.State = ICS_Adapter.Data.SeriesState.SS_DELETED;
				return true;
			});

			seriesList.ForEach(series => {
				var data = adapter.DataItems.FirstOrDefault(dataItem => dataItem.Name == series.SeriesId);
				// Returned series whose SeriesId matches no adapter item are skipped rather than
				// added.
				if ( data == null ) {
					return;
				}
				data.Description = series.Label;
				data.Formula = series.Fql;
				data.State = ICS_Adapter.Data.SeriesState.SS_UPDATED;
			});

			_chartProx.ProcessAdapterAsync(_seriesName, adapter);
		}

		/// <summary>
		/// Adds one transformation and, recursively, its nested Menu. A missing resource label or a
		/// disabled transformation skips it together with all of its children. Otherwise there are
		/// three kinds: dialog launchers, binary ones with a submenu of partner series, and
		/// URL-based unary ones.
		/// </summary>
		private void BuildTransformationMenuItem(MenuGenerator generator, KeyValuePair<string, RightClickTransformation> transformation, IEnumerable<SeriesProxy> additionalSeries) {
			string menuString = TransformationsMenuLabels.ResourceManager.GetString(transformation.Value.Display);
			if ( menuString == null ) {
				// bail because this one was not present... and will continue to error
				return;
			}
			string logName = transformation.Value.Id;

			if ( !transformation.Value.IsEnabled ) {
				return; // No entry
			}
			if ( transformation.Value.LaunchesDialog ) {
				// The foreach variables and transformation.Value are captured per entry, so each
				// click applies its own transformation with its own partner series.
				generator.AddEntry(new MenuEntry(transformation.Key, menuString, ((_) => {
					LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new {
						rightClick = logName
					});
					LaunchEconDialog(transformation.Value);
				})));
			}
			else if ( transformation.Value.IsBinary ) {
				// A binary transformation with no other series on the plot adds nothing in this
				// branch. If it also has a Menu, the HasMenu block below opens the submenu itself.
				if ( additionalSeries.Any() ) {
					generator.OpenSubmenu(transformation.Key, menuString);
					foreach ( SeriesProxy series in additionalSeries ) {
						generator.AddEntry(new MenuEntry(series.Name, series.Label, ((_) => {
							LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new {
								rightClick = logName
							});
							FetchAndApplyTransformation(transformation.Value, series);
						})));
					}
					// When nested items follow, the submenu stays open here, so the HasMenu block
					// can add a separator and the nested entries inside it before closing.
					if ( !transformation.Value.HasMenu ) {
						generator.CloseSubmenu();
					}
				}
			}
			else if ( transformation.Value.Url != null ) {
				generator.AddEntry(new MenuEntry(transformation.Key, menuString, ((_) => {
					LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new {
						rightClick = logName
					});
					FetchAndApplyTransformation(transformation.Value);
				})));
			}

			// Either continues the binary submenu left open above, after a separator, or opens a
			// fresh submenu. In both cases exactly one CloseSubmenu follows the recursive
			// children.
			if ( transformation.Value.HasMenu ) {
				if ( transformation.Value.IsBinary && additionalSeries.Any() ) {
					generator.AddSeparator();
				}
				else {
					generator.OpenSubmenu(transformation.Key, menuString);
				}
				foreach ( KeyValuePair<string, RightClickTransformation> nestedTransformation in transformation.Value.Menu ) {
					BuildTransformationMenuItem(generator, nestedTransformation, additionalSeries);
				}
				generator.CloseSubmenu();
			}
		}

		private void AppendInTransformationsMenu(MenuGenerator generator) {
			ReadOnlyDictionary<string, RightClickTransformation> rightClickTransformations = Services.GetServiceOrThrow<IStaticResourceManager>().RightClickTransformations;

			// A lazy Except over the plot's series, excluding this one; it is re-evaluated each
			// time BuildTransformationMenuItem calls Any or enumerates it.
			IEnumerable<SeriesProxy> rhsList = _plotProx.Series.Except(_seriesProx);
			foreach ( KeyValuePair<string, RightClickTransformation> transformation in rightClickTransformations ) {
				BuildTransformationMenuItem(generator, transformation, rhsList);
			}
		}

		private void GenerateAnnotationEntry(MenuGenerator generator, IEnumerable<int> selectedAnnotations, int annotId) {
			IStaticResourceManager manager = Services.GetServiceOrThrow<IStaticResourceManager>();
			// The label comes from the toFriendly map by id. The entry is checked when the id is
			// in the selected set passed in by the annotations helper.
			generator.AddEntry(new MenuEntry(manager.AnnotationList.toFriendly[annotId], manager.AnnotationList.toFriendly[annotId], (_ => {
				var thisId = annotId;
				// The annotation arguments are computed at click time from the selected set
				// captured when the menu was built.
				var newArgs = SharedMenuGenerators.GetAnnotationArgs(thisId, selectedAnnotations, Services);
				_chartProx.HandleAnnotationAsync(new SelectedAnnotation(thisId, newArgs, Services.GetServiceOrThrow<IStaticResourceManager>()), _seriesProx.Name);
			}), isToggleable: ToggleType.CanToggle, toggleByDefault: selectedAnnotations.Contains(annotId) ? IsToggled.On : IsToggled.Off));
		}

		// Comps Menu
		private void AppendInCompsMenu(MenuGenerator generator) {
			// The as casts yield null for other proxy types, so the Remove and Resync entries are
			// decided independently. Remove appears only on price charts whose comps are not
			// parameter controlled.
			var _priceChart = _chartProx as PriceChartProxy;
			if ( _priceChart != null && !IsComparisonIdParameterControlled ) {
				generator.AddEntry(new MenuEntry("Remove", FdsChartResources.Remove, ((_) => _priceChart.RemoveCompSeriesAsync(SeriesName))));
			}

			var _compSeries = _seriesProx as CompSeriesProxy;
			if ( _compSeries != null ) { // We don't want do be able to resync the parent to the parent
				generator.AddEntry(new MenuEntry("Resync to Parent", FdsChartResources.ResyncToParent, ((_) => _compSeries.ResyncCompSeriesToParentAsync())));
			}
		}

		// DrawingTool Menu
		private void AppendInDrawingToolsMenu(MenuGenerator generator) {
			// drawingSeries is null when the proxy is not a DrawingSeriesProxy, and it is passed
			// to the edit dialog as is.
			var drawingSeries = _seriesProx as DrawingSeriesProxy;

			generator.AddEntry(new MenuEntry("Edit...", FdsChartResources.Edit, (_ => Services.GetServiceOrThrow<IDialogServices>().LaunchEditDrawingToolInstanceOptions(drawingSeries, _chartProx))));

			if ( SupportsParallelCopy ) {
				generator.AddEntry(new MenuEntry("Add Parallel", FdsChartResources.AddParallel, (_ => _chartProx.AddParallelDrawingToolAsync(_seriesProx))));
			}

			if ( SupportsStretch ) {
				// The checked state is read from the two-point proxy's IsExtended when the menu is
				// built; the click toggles stretching through the chart's drawing tool manager.
				var _drawingSeriesProx = _seriesProx as TwoPointDrawingSeriesProxy;
				generator.AddEntry(new MenuEntry("Stretch Across Chart", FdsChartResources.StretchAcrossChart, (_ => _chartProx.DrawingToolManager.ToggleStretchDrawingToolAsync(_drawingSeriesProx)),
					isToggleable: ToggleType.CanToggle, toggleByDefault: _drawingSeriesProx.IsExtended ? IsToggled.On : IsToggled.Off));
			}

			if ( SupportsRemovalTool ) {
				// The single-tool label and its description both embed SingleToolName; the
				// description uses the same RemoveGroup format string as series group removal.
				string currentToolString = $"Remove {SingleToolName}";
				string currentToolDescription = String.Format(FdsChartResources.RemoveGroup, SingleToolName);
				generator.AddEntry(new MenuEntry(currentToolString, currentToolDescription, ((_) => _chartProx.DrawingToolManager.RemoveDrawingToolAsync(_seriesProx))));

				string allTools = $"Remove All {PluralToolName}";
				string allToolsDescription = String.Format(FdsChartResources.RemoveAll, PluralToolName);
				Action<FDSChartMenuInfo> startFunc = (_ => _chartProx.DrawingToolManager.RemoveAllDrawingToolsAsync());

				generator.AddEntry(new MenuEntry(allTools, allToolsDescription, startFunc));
			}

			// Added for every drawing-tool series regardless of the SupportsRemovalTool flag, and
			// clears all drawing tools through the chart's manager.
			var allToolEntry = new MenuEntry("Remove All Drawing Tools", FdsChartResources.RemoveAllDrawingTools,
				(_ => _chartProx.DrawingToolManager.RemoveAllDrawingToolsAsync()));

			generator.AddEntry(allToolEntry);
		}
		#endregion
	}
}
