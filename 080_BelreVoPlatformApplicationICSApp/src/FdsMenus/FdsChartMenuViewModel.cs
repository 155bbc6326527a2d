/*
 * Builds a chart's context menu by writing entries into a MenuGenerator. A collection of per-plot
 * menu view models follows the chart proxy's plot proxies. AppendIntoGenerator first lets one of
 * those plot menus add plot- and series-specific entries. It then appends the chart-wide Format,
 * Copy As, Actions, Toolbars and Refresh entries. Entry actions call the services resolved in the
 * constructor and mostly start async work without awaiting it, while environment flags decide
 * whether the chart type option editors and an Add Volume Plot entry appear.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Collections.Generic;
using System.Linq;

using BelreVo.Platform.Application.ICS.Application.Exporting;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.WelleDor;

namespace BelreVo.Platform.Application.ICS.Application.FdsMenus
{
	[SuppressMessage("StyleCop.CSharp.OrderingRules", "SA1201:St", Justification = "Preserve region ordering")]
	[SuppressMessage("Major Code Smell", "S1450:Making 'private' fields readonly will create a class that is easier to test.", MessageId = "_chartServices", Justification = "Preserve field ordering")]
	[SuppressMessage("Major Code Smell", "S1450:Making 'private' fields readonly will create a class that is easier to test.", MessageId = "_stylesetServices", Justification = "Preserve field ordering")]
	[SuppressMessage("Major Code Smell", "S1450:Making 'private' fields readonly will create a class that is easier to test.", MessageId = "_dialogServices", Justification = "Preserve field ordering")]
	[SuppressMessage("Major Code Smell", "S1450:Making 'private' fields readonly will create a class that is easier to test.", MessageId = "_exportingServices", Justification = "Preserve field ordering")]
	[SuppressMessage("Major Code Smell", "S1450:Making 'private' fields readonly will create a class that is easier to test.", MessageId = "_engineProx", Justification = "Preserve field ordering")]
	internal class FdsChartMenuViewModel : ViewModelBase
	{
		#region Private Fields

		private readonly ChartProxy _chartProx;
		private readonly IChartsServices _chartServices;
		private readonly IStylesetsServices _stylesetServices;
		private readonly IDialogServices _dialogServices;
		private readonly IChartTabService _chartTabService;
		private readonly IChartExportService _exportService;
		private readonly EngineProxy _engineProx;
		private readonly FdsChartViewModel _fdsChartVM;

		/// <summary>
		/// Mirrors the engine's top toolbar setting; it stays null when the constructor finds no
		/// charting application service.
		/// </summary>
		private readonly BoundProperty<bool> _isTopToolbarVisible;

		/// <summary>
		/// Derived from the chart proxy's plot proxies property, with each item made by
		/// PlotMenuFromProxy.
		/// </summary>
		private readonly TransformedCollectionProperty<PlotProxy, FdsPlotMenuViewModel> _plotMenus;

		#endregion Private Fields

		#region Properties

		private bool IsTopToolbarVisible
		{
			get => this._isTopToolbarVisible.Value;
			// Only asks the engine to change the setting, without awaiting it; the bound property
			// is not written here, so reading right after a set can still give the old value.
			set => this._engineProx.SetTopToolbarVisibleAsync(value);
		}

		private bool IsTabStripVisible
		{
			get => _chartTabService.Tabs.IsVisible;
			set
			{
				// Visibility is changed through the tab service's show and hide calls rather than
				// by writing Tabs.IsVisible.
				if (value)
				{
					_chartTabService.ShowTabs();
				}
				else
				{
					_chartTabService.HideTabs();
				}
			}
		}

		internal IEnumerable<FdsPlotMenuViewModel> PlotMenus => _plotMenus;

		#endregion Properties

		#region Constructor

		[ExcludeFromCodeCoverage]
		internal FdsChartMenuViewModel(ChartProxy chartProx, FdsChartViewModel fdsChartVM, IServiceProvider services)
			: base(services)
		{
			if (chartProx == null)
			{
				throw new ArgumentNullException(nameof(chartProx));
			}

			if (fdsChartVM == null)
			{
				throw new ArgumentNullException(nameof(fdsChartVM));
			}

			this._chartProx = chartProx;
			this._fdsChartVM = fdsChartVM;
			this._chartServices = services.GetService<IChartsServices>();
			this._stylesetServices = services.GetService<IStylesetsServices>();
			this._dialogServices = services.GetService<IDialogServices>();
			this._chartTabService = services.GetService<IChartTabService>();
			this._exportService = services.GetService<IChartExportService>();

			// The base class maps each plot proxy under PlotProxiesPropertyName to a plot menu
			// through PlotMenuFromProxy.
			this._plotMenus = base.TransformCollection<PlotProxy, FdsPlotMenuViewModel>(
				ChartProxy.PlotProxiesPropertyName,
				this._chartProx,
				this.PlotMenuFromProxy);

			var app = this.Services.GetService<IChartingApplication>();
			// Without the charting application service both _engineProx and _isTopToolbarVisible
			// stay null.
			if (app != null)
			{
				this._engineProx = app.ShellViewModel.ChartApplication.Engine;
				this._isTopToolbarVisible = this.BindProperty<bool>("ICS$SHOW_TOP_TOOLBAR", this._engineProx);
			}
		}

		#endregion Constructor

		public void AppendIntoGenerator(MenuGenerator generator, string plotName, string seriesName)
		{
			var bip = this.Services.GetService<BindableInstancePropertiesService>();
			// When the UI is disabled the generator receives no entries at all, not even the
			// chart-wide ones.
			if (!bip.UIEnabled)
			{
				return;
			}

			var added = false;

			// First choice is the plot menu named by plotName, which reports whether it added
			// anything; for example, plot "Price" with series "Close" goes to the Price menu with
			// "Close".
			if (!string.IsNullOrEmpty(plotName))
			{
				var menu = this.PlotMenus.FirstOrDefault(pm => pm.PlotName == plotName);
				if (menu != null)
				{
					added = menu.AppendIntoGenerator(generator, seriesName);
				}
			}

			// Fallback when no plot name was given, no menu matched, or the matched menu added
			// nothing: entries are found by series name instead.
			if (!added)
			{
				foreach (var series in this._chartProx.SeriesObjects)
				{
					// Every series with the given name is handled, so two series sharing a name
					// each get their own set of entries.
					if (series.Name != seriesName)
					{
						continue;
					}

					foreach (var plotMenu in this.PlotMenus)
					{
						// Skips plot menus whose plot is no longer among the chart's plot proxies;
						// the first remaining one receives the series, and the check does not look
						// at which plot holds that series.
						if (this._chartProx.PlotProxies.FirstOrDefault(x => x.PlotName == plotMenu.PlotName) == null)
						{
							continue;
						}

						plotMenu.AppendIntoGenerator(generator, series);
						break;
					}
				}
			}

			// Read once so the CSV entry below is decided from the behavior at build time.
			var behavior = this._chartProx.ChartTypeBehavior;

			generator.AddSeparator();

			generator.AddEntry(new ALVATECChartSystemMenuEntry("Format", FdsChartResources.Format, "SYS_EDIT"));
			generator.AddEntry(new ALVATECChartSystemMenuEntry("Reset Zoom", FdsChartResources.ResetZoom, "SYS_UNZOOM"));

			generator.AddSeparator();

			//Copy As
			generator.OpenSubmenu("Copy As", FdsChartResources.CopyAs);

			// Shared by every Copy As entry: it logs the chosen format as a chart usage record,
			// then starts the clipboard copy without awaiting it.
			Action<ChartClipboardFormat> copy = (ChartClipboardFormat format) =>
			{
				LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.ChartOps, () => new { Operation = new { Name = "rightClick", Value = format.ToString() } });
				this._exportService.CopyToClipboardAsync(this._chartProx, format);
			};

			generator.AddEntry(new MenuEntry("Bitmap", FdsChartResources.Bitmap, info => copy(ChartClipboardFormat.Bitmap)));
			generator.AddEntry(new MenuEntry("Metafile", FdsChartResources.Metafile, info => copy(ChartClipboardFormat.Metafile)));
			generator.AddEntry(new MenuEntry("Enhanced Metafile", FdsChartResources.EnchancedMetafile, info => copy(ChartClipboardFormat.EnhancedMetafile)));
			// CSV is offered only when the chart type behavior allows copying as CSV.
			if (behavior.CanCopyAsCSV)
			{
				generator.AddEntry(new MenuEntry("Excel CSV", FdsChartResources.ExcelCsv, info => copy(ChartClipboardFormat.Csv)));
			}
			generator.AddEntry(new MenuEntry("Active Chart", FdsChartResources.ActiveChart, info => copy(ChartClipboardFormat.ActiveChart)));

			generator.CloseSubmenu();
			// end Copy As

			generator.OpenSubmenu("Actions", FdsChartResources.Actions);

			// A new document gets an empty name and the current chart's type.
			generator.AddEntry(new MenuEntry("New", FdsChartResources.New, info => _chartServices.NewDocumentAsync(string.Empty, this._chartProx.ChartType)));

			generator.AddEntry(new MenuEntry("Open", FdsChartResources.Open, info => _chartServices.OpenDocumentAsync()));

			generator.AddEntry(new MenuEntry("Save", FdsChartResources.Save, info => _chartServices.SaveActiveDocumentAsync()));

			generator.AddEntry(new MenuEntry("Save As", FdsChartResources.SaveAs, info => _chartServices.SaveActiveDocumentAsAsync()));

			generator.AddEntry(new MenuEntry("Manage Charts", FdsChartResources.ManageCharts, info => _dialogServices.LaunchFileManager()));

			generator.AddEntry(new MenuEntry("Print Chart...", FdsChartResources.PrintChart, info => this._fdsChartVM.QuickPrint()));

			//Change Styleset
			generator.AddEntry(new MenuEntry(
				"Change Styleset (" + this._engineProx.ActiveStylesetPath.GetDisplayString() + ")",
				string.Format(FdsChartResources.ChangeStyleset, this._engineProx.ActiveStylesetPath.GetDisplayString()),
				(info) => _stylesetServices.OpenStylesetAsync()));

			// The charting application is resolved when the entry is clicked, not when the menu is
			// built.
			generator.AddEntry(new MenuEntry("Application Settings", FdsChartResources.ApplicationSettings,
				info => this.Services.GetService<IChartingApplication>().ShellViewModel.ChartApplication.LaunchApplicationSettingsDialog()));

			generator.CloseSubmenu(); // end Actions

			generator.OpenSubmenu("Toolbars", FdsChartResources.Toolbars);

			// The toggle mark shown is read when the menu is built, while the click flips whatever
			// value is current at click time.
			generator.AddEntry(new MenuEntry("Show Top Toolbar", FdsChartResources.ShowTopToolbar, info => this.IsTopToolbarVisible = !this.IsTopToolbarVisible,
				ToggleType.CanToggle, this.IsTopToolbarVisible ? IsToggled.On : IsToggled.Off));

			generator.AddEntry(new MenuEntry("Show Tabs", FdsChartResources.ShowTabs, info => this.IsTabStripVisible = !this.IsTabStripVisible,
				ToggleType.CanToggle, this.IsTabStripVisible ? IsToggled.On : IsToggled.Off));

			generator.CloseSubmenu();

			// Forces the chart proxy to update without awaiting the result.
			generator.AddEntry(new MenuEntry("Refresh", FdsChartResources.Refresh, info => this._chartProx.ForceUpdateAsync()));
			generator.AddSeparator();

			// The chart type options block brings its own separators before and after.
			if (EnvironmentFlag.ChartTypeEditingModeEnabled)
			{
				AppendInChartTypeOptionsMenu(generator);
			}

			if (EnvironmentFlag.EnableIntraday)
			{
				generator.AddEntry(new MenuEntry("Add Volume Plot", FdsChartResources.AddVolumePlot, info =>
				{
					// The continuation runs on the UI only if adding the plot completed; it
					// deletes each series the new plot came with, then adds a single "Volume"
					// series.
					this.Services.GetServiceOrThrow<ICoordinator>()
						.ContinueOnUI(this._chartProx.AddPlotAsync("Volume Plot"), vp =>
						{
							vp.Series.ForEach(s => vp.DeleteSeriesAsync(s));
							vp.AddSeriesAsync("Volume");
						}, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
				}));
			}
		}

		private void AppendInChartTypeOptionsMenu(MenuGenerator gen)
		{
			// Resolved once at build time and shared by both defaults entries below.
			ChartTypeDefinitionCollection chartTypeDefCollection
				= this.Services.GetServiceOrThrow<IStaticResourceManager>().ChartTypeBehaviors;

			gen.AddSeparator();

			gen.AddEntry(new MenuEntry("Chart ChartType Options", FdsChartResources.ChartChartTypeOptions,
				info => this.Services.GetServiceOrThrow<IDialogServices>().LaunchEditChartTypeOptions(this._chartProx)));

			// The submenu uses the same resource string as its identifier and its label.
			gen.OpenSubmenu(FdsChartResources.Defaults, FdsChartResources.Defaults);

			// Both defaults editors receive the chart type definitions, the chart's behavior key
			// and the chart proxy itself.
			gen.AddEntry(new MenuEntry(FdsChartResources.PlotChartTypeOptionsDefaults, FdsChartResources.PlotChartTypeOptionsDefaults,
					info => this.Services.GetServiceOrThrow<IDialogServices>().LaunchEditPlotChartTypeOptionsDefaults(chartTypeDefCollection,
						this._chartProx.ChartTypeBehaviorKey, this._chartProx)));
			gen.AddEntry(new MenuEntry(FdsChartResources.SeriesChartTypeOptionsDefaults, FdsChartResources.SeriesChartTypeOptionsDefaults,
					info => this.Services.GetServiceOrThrow<IDialogServices>().LaunchEditSeriesChartTypeOptionsDefaults(chartTypeDefCollection,
						this._chartProx.ChartTypeBehaviorKey, this._chartProx)));
			gen.CloseSubmenu();
			gen.AddSeparator();
		}

		private FdsPlotMenuViewModel PlotMenuFromProxy(PlotProxy plotProx)
		{
			// Zoom plots get the zoom-specific menu view model, and every other plot proxy gets
			// the base plot menu.
			if (plotProx is ZoomPlotProxy)
			{
				return new FdsChartZoomPlotMenuViewModel((ZoomPlotProxy)plotProx, this._chartProx, Services);
			}
			else
			{
				return new FdsPlotMenuViewModel(plotProx, this._chartProx, Services);
			}
		}
	}
}
