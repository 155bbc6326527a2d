using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions.Serialization;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Proxies;

using IApplicationService = BelreVo.Platform.Application.ICS.Application.Services.IApplicationService;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
	/// <summary>
	/// Toolbox options view model that manages the options settings provided in the options panel
	/// for the drawing toolbox options pane
	/// 
	/// There are two modes/states for this framework:
	/// 1. Tool type options mode
	///     a user has invoked new-drawing tool defaults & settings, which uses the parameterless
	///     constructor for this framework. This is implied by a null field drawing series.
	///     
	///     Logic affecting this mode is performed in flows and properties with IsToolTypeOptionsMode.
	///     
	/// 2. Tool instance options mode
	///     A user has invoked the modification of a set of options on a drawing series instance, 
	///     which uses the preferred constructor for this framework. This is implied by a 
	///     non-null drawing series object
	///     
	///     Logic affecting this mode is performed in flows and properties with IsToolInstanceOptionsMode.
	/// </summary>
	public class DrawingToolboxOptionsViewModel : BaseDialogViewModel
	{
		#region Backing Observable Properties

		// As much as possible, number and order these by their order in the view:
		private readonly ObservableProperty<DrawingToolboxViewModel> _toolboxViewModel;
		private readonly ObservableProperty<DrawingToolOptionCollectionViewModel> _toolOptionsViewModel;

		private readonly ObservableProperty<bool> _isToolboxVisible;
		#endregion

		/// <summary>
		/// Null selects tool type options mode and non-null selects tool instance mode; the value
		/// is set once in the constructor, so the mode never changes for the life of the dialog.
		/// </summary>
		private readonly DrawingSeriesProxy _drawingSeries = null; // Used by tool instance mode

		// Persistent state
		// The DrawingTools selected in the UI for generating the current ToolOptionsViewModel
		// Framework Invariant: should never be None or null (initialized values) & is the last DrawingTool whose option view model is dirty
		DrawingTools _lastSetActiveTool;

		// Need to cache all modified configuration options settings (if not committed to the controller state)
		readonly Dictionary<DrawingTools, DrawingToolOptionCollectionViewModel> _currentlyDirtyConfigurationOptionsViewModels;
		#region Bindable Properties

		/// <summary>
		/// All tools bound to single or multiple places in the view
		/// </summary>
		public DrawingToolboxViewModel ToolboxViewModel
		{
			get { return _toolboxViewModel.Value; }
		}

		/// <summary>
		/// All of the option inputs
		/// </summary>
		public DrawingToolOptionCollectionViewModel ToolOptionsViewModel
		{
			get { return _toolOptionsViewModel.Value; }
			private set { _toolOptionsViewModel.Value = value; } 
		}
		
		/// <summary>
		/// Determines the visibility of the toolbox panel & its resize tool
		/// The toolbox is only visible in tool type options mode,
		/// since in tool instance options mode, one should not be able to reassign
		/// a drawing tool's type
		/// </summary>
		public bool IsToolboxVisible
		{
			get { return _isToolboxVisible.Value; }
		}

		#endregion

		#region Static Creation Methods
		/// <summary>
		/// Generate a tool options view model that reflects New-drawing defaults options configuration state
		/// </summary>
		public static DrawingToolboxOptionsViewModel CreateToolTypeOptionsViewModel([UIServices] IServiceProvider services, ChartProxy chartProxy)
		{
			return new DrawingToolboxOptionsViewModel(services, chartProxy);
		}
		/// <summary>
		/// Generate a tool options view model that reflects tool instance options configuration state
		/// </summary>
		public static DrawingToolboxOptionsViewModel CreateToolInstanceOptionsViewModel([UIServices] IServiceProvider services, ChartProxy chartProxy, DrawingSeriesProxy drawingSeries)
		{
			return new DrawingToolboxOptionsViewModel(services, chartProxy, drawingSeries);
		}

		#endregion

		#region Constructors
		private DrawingToolboxOptionsViewModel([UIServices] IServiceProvider services, ChartProxy proxy, DrawingSeriesProxy drawingSeries = null) : base(services)
		{
			Contract.Requires(services != null);
			Contract.Requires(proxy != null);
		
			Height = 660;
			IsContentBorderColorEnabled = false;
			IsContentBorderPaddingEnabled = false;

			// Must be assigned before any mode check below; IsToolTypeOptionsMode reads this
			// field, so title, width, toolbox visibility and the first options view model all
			// depend on this order.
			_drawingSeries = drawingSeries;

			// Instantiate properties
			_toolboxViewModel = CreateProperty(nameof(ToolboxViewModel), new DrawingToolboxViewModel(services, proxy, false));
			_isToolboxVisible = CreateProperty(nameof(IsToolboxVisible), IsToolTypeOptionsMode());
			
			// Non-binding properties, GUI framework
			Title = IsToolTypeOptionsMode() ? "Drawing Tool Defaults" : "Edit Drawing Tool";
			Width = IsToolTypeOptionsMode() ? 700 : 510;
			ApplyVisible = IsToolInstanceOptionsMode();

			// TrendLine is the initial tool, so the first options panel shows its defaults and the
			// framework invariant of a non-None active tool holds from construction.
			_lastSetActiveTool = DrawingTools.Trendlines;
			_currentlyDirtyConfigurationOptionsViewModels = new Dictionary<DrawingTools, DrawingToolOptionCollectionViewModel>();

			// The option collection must exist before the toolbox binding is set up, because
			// activating a tool caches the current ToolOptionsViewModel under the previous tool.
			_toolOptionsViewModel = CreateProperty(nameof(ToolOptionsViewModel), GenerateOptionCollectionViewModel(_lastSetActiveTool, _drawingSeries));
			// Binding with the initial-call flag may invoke OnActiveDrawingToolsChanged for a tool
			// that is already active, which is why ToolOptionsViewModel has to be set first.
			InitDrawingToolboxViewModel();
		}
		#endregion

		#region Toolbox View Model Instantiation

		/// <summary>
		/// Initialize the DrawingToolboxViewModel to host a single tool bringing up options in an options panel:
		/// for both the detail drawing tools and the drawing tools 
		/// </summary>
		private void InitDrawingToolboxViewModel()
		{
			foreach (DrawingToolViewModel toolBoxTool in GetToolViewModelsFromToolbox())
			{
				var toolVm = toolBoxTool;
				// Clearing each tool's own options leaves this dialog's panel as the only place
				// options are edited.
				toolVm.Options = null;
				toolBoxTool.Bind(t => t.IsActive, (bool isActive) =>
				{
					// Only activation reacts; the deactivation done inside
					// OnActiveDrawingToolsChanged would otherwise re-enter the handler.
					if (!isActive) return;
					OnActiveDrawingToolsChanged(toolVm.ToolType);
				}, true);
			}
		}

		private ZoomToolViewModel GetZoomToolViewModelFromToolbox()
		{
			return ToolboxViewModel.InteractionTools.Tools.OfType<ZoomToolViewModel>().SingleOrDefault();
		}

		private IEnumerable<DrawingToolViewModel> GetToolViewModelsFromToolbox()
		{
			return ToolboxViewModel.Categories.WhereNotNull().SelectMany(catVm => catVm.Tools);
		}

		#endregion

		private DrawingToolOptionCollectionViewModel GenerateOptionCollectionViewModel(DrawingTools activeDrawingTool, DrawingSeriesProxy drawingSeries)
		{
			var drawingToolConfigOptionService = Services.GetServiceOrThrow<IDrawingToolConfigurationOptionService>();
			if (IsToolTypeOptionsMode())
			{
				// Check if there's a cached viewmodel
				DrawingToolOptionCollectionViewModel dirtyConfigOptions = null;
				// Returning the cached instance keeps unsaved edits when the user switches back to
				// a tool already visited in this dialog.
				if (_currentlyDirtyConfigurationOptionsViewModels.TryGetValue(activeDrawingTool, out dirtyConfigOptions))
				{
					// Return cached view model
					return dirtyConfigOptions;
				}

				// This switch statement is responsible for the connection between the tool types
				// seen in the UI and their standalone view model implementations:
				//
				// If a standalone options vm are desired, switch on the involved active drawing tool
				// and return a custom view model (composite views still extend from ToolOptionViewModelBase):
				// DrawingToolOptionCollectionViewModel.CreateStandaloneCompositeOptionForDetailsDrawingToolTypeViewModel
				//		- option for the service should be more domain specific
				//		- omitted as views are not available: tool tip, quad calc, trend fit

				// Else just default options view model by grabbing the default options from tool configuration service and passing them into 
				// DrawingToolOptionCollectionViewModel.CreateToolTypeViewModel
				switch (activeDrawingTool)
				{
					case DrawingTools.Crosshairs:
						var crosshairOptionsVm = new CrosshairsOptionsViewModel(Services);
						return DrawingToolOptionCollectionViewModel.CreateStandaloneCompositeOptionForDetailsDrawingToolTypeViewModel(Services, crosshairOptionsVm);
					case DrawingTools.Zoom:
						var zoomDrawingToolOptionViewModel = new Panes.Drawing.ZoomTool.ZoomToolOptionsViewModel(Services);
						return DrawingToolOptionCollectionViewModel.CreateStandaloneCompositeOptionForDetailsDrawingToolTypeViewModel(Services, zoomDrawingToolOptionViewModel);
					default:

						var defaultOptions = drawingToolConfigOptionService.GetDefaultOptions(activeDrawingTool);

						// (default) Populate the view model and return it
						return DrawingToolOptionCollectionViewModel.CreateToolTypeViewModel(Services, defaultOptions);
				}
			}

			// Case 2: Tool Instance Options mode
			// Populate & return with options grabbed from the _currentDrawingSeries' configuration options

			// Initially generate with empty option collection, and then asynchronously populate the view model
			var optionCollectionVm = DrawingToolOptionCollectionViewModel.CreateToolInstanceViewModel(Services, Enumerable.Empty<ConfigurationOption>());
			// Options arrive asynchronously and are assigned on the UI thread; if the fetch faults
			// or is cancelled, the panel stays empty with no error shown.
			Services.GetServiceOrThrow<ICoordinator>()
				.ContinueOnUI(drawingSeries.GetConfigurationOptionsAsync(),
					optionCollection => { optionCollectionVm.Options = optionCollection; },
					TaskContinuationOptions.OnlyOnRanToCompletion);
			// Always true on this path, since only instance mode reaches it; it shows the
			// save-as-default choice.
			optionCollectionVm.IsSaveAsDefaultSettingsVisible = IsToolInstanceOptionsMode();
			return optionCollectionVm;

		}

		private bool IsToolTypeOptionsMode()
		{
			return !IsToolInstanceOptionsMode();
		}

		private bool IsToolInstanceOptionsMode()
		{
			return _drawingSeries != null;
		}
		
		/// <summary>
		/// Callback for changes in drawing tool activation
		/// 1. regenerate option collection view model
		/// 2. cache any modified drawing tools configuration settings as additional state framework overhead
		/// 3. deactivate any previously active drawing tools (this framework hijacks prior supported interactions)
		/// Invariant: should be called in response to a new drawing tool activation from a drawing tool toolbox view model.
		/// </summary>
		private void OnActiveDrawingToolsChanged(DrawingTools activeTool)
		{
			// Instance mode has no toolbox to switch tools, so there is nothing to cache or
			// regenerate.
			if (IsToolInstanceOptionsMode()) return;

			// Cache the dirty view model to a real configuration option collection, then commit each dirty 
			// configuration option view model to the state in Apply using the _lastSetActiveTool
			_currentlyDirtyConfigurationOptionsViewModels[_lastSetActiveTool] = this.ToolOptionsViewModel;

			// Deactivate any previously active drawing tool
			foreach (DrawingToolViewModel toolVm in GetToolViewModelsFromToolbox())
			{
				// Setting IsActive to false here triggers the bound handler, which returns early
				// because only activation is handled.
				if (toolVm.IsActive && toolVm.ToolType != activeTool)
				{
					toolVm.IsActive = false;
				}
			}
			// Updated after caching and before regeneration; reversing this order would cache the
			// panel under the new tool.
			_lastSetActiveTool = activeTool;
			this.OnLastSetActiveToolChanged();
		}

		/// <summary>
		/// Effect an options view change based, either in a new tool type or in the options for a new tool instance
		/// </summary>
		private void OnLastSetActiveToolChanged()
		{
			ToolOptionsViewModel = GenerateOptionCollectionViewModel(_lastSetActiveTool, _drawingSeries);
		}
		
		#region BaseDialogViewModel Overrides

		/// <summary>
		/// Apply still exists for keeping the dialog up
		/// </summary>
		public override void OnApplyClick()
		{
			this.ApplyCurrentConfigurationOptions();
		}

		public override bool OnOkayClick()
		{
			if (IsToolInstanceOptionsMode())
			{
				ApplyCurrentConfigurationOptions();
			}
			else // (IsToolTypeOptionsMode())
			{
				// Cache the dirty view model to a real configuration option collection, then commit each dirty 
				// configuration option view model to the state in Apply using the _lastSetActiveTool
				_currentlyDirtyConfigurationOptionsViewModels[_lastSetActiveTool] = this.ToolOptionsViewModel;

				var saveConfigOptionTasks = new List<Task>();
				foreach (var dirtyConfigOption in _currentlyDirtyConfigurationOptionsViewModels)
				{
					var dirtyConfigOptionToolType = dirtyConfigOption.Key;
					var dirtyConfigOptionsVm = dirtyConfigOption.Value;

					// Generate configuration option view models commit them into IDrawingToolConfigurationOptionService state as default options for the drawing tools
					// How the options are applied depends on the class style of the options view model:
					// If it's a standalone + composite view model, call apply on it
					// otherwise, commit the configuration options
					if (dirtyConfigOptionsVm.StandaloneCompositeOptionForDetailsDrawingTool == null)
					{
						var getConfigOptionsTask = dirtyConfigOptionsVm.GenerateUserSetOptionsAsync();
						saveConfigOptionTasks.Add(CommitConfigurationOptionToServiceAsync(getConfigOptionsTask, dirtyConfigOptionToolType));
					}
					else
					{
						saveConfigOptionTasks.Add(dirtyConfigOptionsVm.StandaloneCompositeOptionForDetailsDrawingTool.ApplyAsync());
					}
					LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "DrawingToolDefaultChanged", () => new { DrawingTool = dirtyConfigOptionToolType.GetAttribute<DisplayDescriptionAttribute>().Description });
				}			

				// Defaults are serialized into application state only after every per-tool commit
				// has finished, so the saved state includes all of them. The returned task is not
				// awaited, so the dialog closes first.
				Tasks.WhenAll(saveConfigOptionTasks.ToArray()).Then(CommitConfigurationOptionDefaultsToApplicationStateAsync);
			}
			// Runs in both modes so no toolbox tool stays active after the dialog closes.
			DeactivateHijackedActiveDrawingTool();
			return true; // close the dialog
		}

		private Task CommitConfigurationOptionDefaultsToApplicationStateAsync()
		{
			return Services.GetServiceOrThrow<ICoordinator>().ScheduleOnUI(() =>
			{
				var configOptionsService = Services.GetServiceOrThrow<IDrawingToolConfigurationOptionService>();
				// Reads back from the service rather than the view models, so defaults saved
				// earlier and left unedited here are serialized as well.
				var defaultConfigOptions = ConfigurationOptionSerializationHelper.SerializeDefaultConfigurationOptions(configOptionsService, false);
				var controllerStateWrapper = new ControllerStateWrapper(Services.GetService<State>(), Services.GetServiceOrThrow<IStaticResourceManager>());
				controllerStateWrapper.DrawingToolDefaultConfigurationOptions = defaultConfigOptions;

				Services.GetServiceOrThrow<IApplicationService>().SaveApplicationStateAsync();
			}, TaskCreationOptions.None);
		}

		private Task CommitConfigurationOptionToServiceAsync(Task<ConfigurationOption[]> getConfigOptionsTask, DrawingTools configOptionTaskTool)
		{
			Contract.Requires(getConfigOptionsTask != null);
			var setConfigurationOptionTask = Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(getConfigOptionsTask,
				(ConfigurationOption[] options) =>
				{
					var configOptionService = Services.GetServiceOrThrow<IDrawingToolConfigurationOptionService>();
					var userSetSeriesColorOptions = options
						.Where(o => configOptionService.FilterOptionByAffinities(o, ConfigurationOptionAffinities.ToolInstance))
						.ToArray();

					// With no options matching the CustomSeriesOptions affinity, the existing
					// defaults for that tool stay unchanged rather than being replaced with an
					// empty set.
					if (!userSetSeriesColorOptions.Any()) return;
					configOptionService.SetDefaultOptions(configOptionTaskTool, userSetSeriesColorOptions);
				}, TaskContinuationOptions.OnlyOnRanToCompletion);
			
			return setConfigurationOptionTask;
		}

		/// <summary>
		/// Apply tool type configuration option/default settings to the currently selected tool instance in the tool panel
		/// Assume it's an initial application of the options
		/// </summary>
		private void ApplyCurrentConfigurationOptions()
		{
			if (IsToolTypeOptionsMode()) return; // Invariant: should only call when in tool instance mode

			// One task feeds both the instance update and the optional save as defaults, so both
			// receive the same option values.
			var getConfigOptionsTask = ToolOptionsViewModel.GenerateUserSetOptionsAsync();
			
			// Immediately apply the options to the tool instance's configuration options
			ApplyCurrentConfigurationOptionsToModel(getConfigOptionsTask);
			
			// Commit the configuration options as defaults, if opted in to
			if (ToolOptionsViewModel.ShouldSaveToolTypeOptionsAsDefaultSettings)
			{
				LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "DrawingToolDefaultChanged", () => new { DrawingTool = "Unknown - Instance" });
				// Application state is saved only after the service holds the new defaults.
				ApplyCurrentConfigurationOptionsAsDefaults(getConfigOptionsTask).Then(CommitConfigurationOptionDefaultsToApplicationStateAsync);
			}
		}

		private Task ApplyCurrentConfigurationOptionsAsDefaults(Task<ConfigurationOption[]> getConfigOptionsTasks)
		{
			Contract.Requires(getConfigOptionsTasks != null);
			
			if (IsToolTypeOptionsMode()) return Tasks.NoOp;

			var drawingTool = _drawingSeries.ToolType;

			return CommitConfigurationOptionToServiceAsync(getConfigOptionsTasks, drawingTool);
		}

		private void ApplyCurrentConfigurationOptionsToModel(Task<ConfigurationOption[]> getConfigOptionsTasks)
		{
			Contract.Requires(getConfigOptionsTasks != null);
			if (IsToolTypeOptionsMode()) return; // Invariant: should only call when in tool instance mode

			var coordinator = Services.GetServiceOrThrow<ICoordinator>();
			var setConfigOptionsTask = getConfigOptionsTasks.Then((ConfigurationOption[] options) => _drawingSeries.ApplyConfigurationOptions(options));
			// The chart is redrawn only after the options have applied without error.
			coordinator.ContinueOnUI(setConfigOptionsTask, () =>
			{
				Services.GetServiceOrThrow<IChartWrapper>().Refresh();
			}, TaskContinuationOptions.OnlyOnRanToCompletion);
		}

		/// <summary>
		/// Deactivate all drawing tools that have been activated by the tool options panel
		/// </summary>
		private void DeactivateHijackedActiveDrawingTool()
		{
			foreach (DrawingToolViewModel toolVm in GetToolViewModelsFromToolbox())
			{
				// Every tool is cleared, not just the last active one, because tool switches may
				// have activated several.
				toolVm.IsActive = false;
			}
		}

		public override bool OnCancelClick()
		{
			DeactivateHijackedActiveDrawingTool();
			return true;
		}
		#endregion
	}
}
