/*
 * Base view model for one drawing tool button. It exposes the tool's name, image, active state and
 * options, plus whether the tool can be used on the current chart. Activation state lives in the
 * tool manager's ActiveDrawingTools collection. The toggle command activates or deactivates
 * through the manager. A collection change then recomputes IsActive and refreshes the chart
 * wrapper. IsSupported is recomputed whenever the chart's ChartTypeBehavior or Frequency changes.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Threading.Tasks;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    public abstract class DrawingToolViewModel : ViewModelBase
    {
        private readonly DrawingToolManagerProxy _ToolManager;
        private readonly ObservableProperty<string> _Name;
        private readonly ObservableProperty<string> _ImageName;
        /// <summary>
        /// Derived from ImageName through Resources.CreateImageUri and recomputed when the
        /// ImageName property changes, so ImageUri needs no setter.
        /// </summary>
        private readonly TransformedProperty<string, Uri> _ImageUri;
        private readonly ObservableProperty<bool> _IsActive;
        private readonly ObservableProperty<ICommand> _ToggleActiveCommand;
        private readonly ObservableProperty<DrawingToolOptionsViewModel> _Options;
        private readonly ObservableProperty<ICommand> _ApplyOptionsCommand;

        private const string NamePropertyName = "Name";
        /// <summary>
        /// Computed by ComputeIsSupported; the dependencies added in the constructor re-evaluate it
        /// when the chart's behavior or frequency changes.
        /// </summary>
        readonly ComputedProperty<bool> _isSupported;
        public bool IsSupported { get { return _isSupported.Value; } }

        private const string ImageNamePropertyName = "ImageName";
        private const string ImageUriPropertyName = "ImageUri";
        private const string IsActivePropertyName = "IsActive";
        private const string ToggleActiveCommandPropertyName = "ToggleActiveCommand";
        private const string OptionsPropertyName = "Options";
        private const string ApplyOptionsCommandPropertyName = "ApplyOptionsCommand";
        protected readonly ChartProxy _chart;
        private readonly DrawingTools _Tool;

        public DrawingTools ToolType { get { return _Tool; } }

        public string Name
        {
            get { return _Name.Value; }
            private set { _Name.Value = value; }
        }

        public string ImageName
        {
            get { return _ImageName.Value; }
            private set { _ImageName.Value = value; }
        }

        /// <summary>
        /// Only Crosshairs has a short tooltip name; every other tool formats the options tooltip
        /// with an empty string.
        /// </summary>
        private static readonly IDictionary<DrawingTools, string> _tooltipNames = new Dictionary<DrawingTools, string> { { DrawingTools.Crosshairs, "Crosshair" } };
        public string OptionsTooltip
        {
            // Example: for Crosshairs the options format is filled with "Crosshair"; for any other
            // tool the format gets an empty string.
            get { return string.Format(DrawingResources.DrawingToolOptionsFormat, _tooltipNames.ContainsKey(_Tool) ? _tooltipNames[_Tool] : string.Empty); }
        }

        public Uri ImageUri { get { return _ImageUri.Value; } }

        public bool IsActive
        {
            get { return _IsActive.Value; }
            set { _IsActive.Value = value; }
        }

        public ICommand ToggleActiveCommand
        {
            get { return _ToggleActiveCommand.Value; }
        }

        public DrawingToolOptionsViewModel Options
        {
            get { return _Options.Value; }
            set { _Options.Value = value; }
        }

        public ICommand ApplyOptionsCommand
        {
            get { return _ApplyOptionsCommand.Value; }
        }

        protected DrawingToolViewModel(IServiceProvider services, DrawingToolManagerProxy toolManager, DrawingTools tool, ChartProxy chart) : base(services)
        {
            if (toolManager == null)
            {
                throw new ArgumentNullException("toolManager");
            }

            _ToolManager = toolManager;
            _Tool = tool;
            _chart = chart;
            _Name = CreateProperty(NamePropertyName, tool.GetDisplayDescription());
            _ImageName = CreateProperty(ImageNamePropertyName, DrawingToolImages.GetImageName(tool));
            _ImageUri = TransformProperty<string, Uri>(ImageUriPropertyName, this, Resources.CreateImageUri, ImageNamePropertyName);
            // Seeded from the manager's current set so a tool that is already active shows as
            // active before any collection change arrives.
            _IsActive = CreateProperty(IsActivePropertyName, _ToolManager.ActiveDrawingTools.Contains(_Tool));
            _ToggleActiveCommand = CreateProperty<ICommand>(ToggleActiveCommandPropertyName, new RelayCommand(ToggleActiveAsync));
            _Options = CreateProperty<DrawingToolOptionsViewModel>(OptionsPropertyName);
            _ApplyOptionsCommand = CreateProperty<ICommand>(
                ApplyOptionsCommandPropertyName,
                new RelayCommand(() => { if (Options != null) Options.ApplyAsync(); }));

            _isSupported = ComputeProperty("IsSupported", ComputeIsSupported);
            _isSupported.AddDependency(chart, "ChartTypeBehavior");
            _isSupported.AddDependency(chart, "Frequency");
            // Any add, remove or reset in the shared collection reaches every tool's view model,
            // and each one recomputes its own state.
            _ToolManager.ActiveDrawingTools.CollectionChanged += WeakEventHandler.Wrap(this,
                (OnActiveDrawingToolsChanged));
        }

        private bool ComputeIsSupported()
        {
            // Starts permissive, so a chart with neither a type behavior nor a frequency supports
            // every tool.
            bool baseSupported = true;
            if(_chart.ChartTypeBehavior != null)
            {
                baseSupported = _chart.ChartTypeBehavior.SupportedDrawingTools.IsValidDrawingTool(_Tool);
            }
            // Frequencies that may repeat x values narrow support further. Example: a tool valid
            // for the chart type whose SupportsNonUniqueXValuesAttribute reports false gives false
            // here.
            if(_chart.Frequency != null && ! _chart.Frequency.GuaranteesUniqueValues())
            {
                baseSupported &= _Tool.GetAttribute<SupportsNonUniqueXValuesAttribute>().Suppported;
            }
            return baseSupported;
        }
        /// <summary>
        /// Message callback -- when user selects/deselects a drawing tool.
        /// </summary>
        public void ToggleActiveAsync()
        {
            // Drops the returned task so the method fits the parameterless RelayCommand; callers
            // that need completion use ToggleActiveAsyncTask.
            ToggleActiveAsyncTask();
        }

        /// <summary>
        /// Task based wrapper for view.  View can perform more clean up after this task is complete
        /// </summary>
        /// <returns>work result</returns>
        public virtual Task ToggleActiveAsyncTask()
        {
            // Decides from the manager's collection, not from IsActive, so the direction stays
            // correct even before IsActive has been refreshed.
            if (!_ToolManager.ActiveDrawingTools.Contains(_Tool))
            {
                return _ToolManager.ActivateDrawingToolAsync(_Tool);
            }

            return _ToolManager.DeactivateDrawingToolAsync(_Tool);
        }

        /// <summary>
        /// Virtual so derived tools can define activity differently; OnActiveDrawingToolsChanged
        /// uses it rather than reading the collection directly.
        /// </summary>
        protected virtual bool ComputeIsActive()
        {
            return _ToolManager.ActiveDrawingTools.Contains(_Tool);
        }

        private void OnActiveDrawingToolsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            IsActive = ComputeIsActive();
            // Refreshes the chart after every collection change, so the chart redraws to match the
            // new set of active tools.
            Services.GetService<IChartWrapper>().Refresh();
        }
    }
}
