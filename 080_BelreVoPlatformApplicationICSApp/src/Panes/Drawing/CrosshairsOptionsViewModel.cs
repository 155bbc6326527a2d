using System;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    /// <summary>
    /// Represents a ViewModel for configuring crosshair options.
    /// </summary>
    public class CrosshairsOptionsViewModel : DrawingToolOptionsViewModel {
        #region Constants

        public const string ShowCrosshairLinesPropertyName = "ShowCrosshairLines";
        public const string ShowTrackBallPropertyName = "ShowTrackBall";
        public const string ShowArrowPropertyName = "ShowArrow";
        public const string SnapToSeriesPropertyName = "SnapToSeries";
        public const string ShowOnAxisCrosshairLabelsPropertyName = "ShowOnAxisCrosshairLabels";
        public const string ShowCrosshairTooltipPropertyName = "ShowCrosshairTooltip";

        #endregion

        #region Constructors

        /// <summary>
        /// Constructs a new <see cref="CrosshairsOptionsViewModel"/> covering the
        /// chart with the specified <paramref name="services"/>.
        /// </summary>
        /// <param name="services">
        /// The services.
        /// </param>
        public CrosshairsOptionsViewModel(IServiceProvider services) 
            : base(services) {
            // Shared state is read here and only written back in ApplyAsync, so edits can be
            // discarded without touching the chart.
            _State = new ControllerStateWrapper(
                Services.GetService<Model.State>(),
                services.GetServiceOrThrow<Model.IStaticResourceManager>()
                );

            bool isBall, isArrow;
            // Must run before the ball and arrow properties are created, and it may rewrite the
            // marker style held in state.
            GetInitialIndicator(out isBall, out isArrow);
            _ShowCrosshairLines = CreateProperty(ShowCrosshairLinesPropertyName, _State.Crosshair);
            _SnapToSeries = CreateProperty(SnapToSeriesPropertyName, _State.SnapToSeries);
            _ShowOnAxisCrosshairLabels = CreateProperty(ShowOnAxisCrosshairLabelsPropertyName, _State.ShowOnAxisCrosshairLabels);
            _ShowCrosshairTooltip = CreateProperty(ShowCrosshairTooltipPropertyName, _State.ShowCrosshairTooltip);
            _ShowTrackBall = CreateProperty(ShowTrackBallPropertyName, isBall);
            _ShowArrow = CreateProperty(ShowArrowPropertyName, isArrow);
            // Set last, after every property holds its starting value.
            IsReady = true;
        }

        #endregion

        #region Fields

        private readonly ControllerStateWrapper _State;

        private readonly ObservableProperty<bool> _ShowCrosshairLines;

        private readonly ObservableProperty<bool> _ShowTrackBall;

        private readonly ObservableProperty<bool> _ShowArrow;

        private readonly ObservableProperty<bool> _SnapToSeries;

        private readonly ObservableProperty<bool> _ShowOnAxisCrosshairLabels;

        private readonly ObservableProperty<bool> _ShowCrosshairTooltip;

        private static readonly ILog Log = LogManager.GetLogger(typeof(CrosshairsOptionsViewModel));

        #endregion

        #region Properties

        /// <summary>
        /// Gets a value indicating whether crosshair lines/crosshair-related highlights
        /// are added to the chart.
        /// </summary>
        /// <value>
        /// <c>true</c> if crosshairs are to be added; otherwise, <c>false</c>.
        /// </value>
        public bool ShowCrosshairLines {
            get { return _ShowCrosshairLines.Value; }
            set { _ShowCrosshairLines.Value = value; }
        }

        /// <summary>
        /// Gets a value indicating whether data points will "snap" to the series
        /// when a crosshair is on the chart.
        /// </summary>
        /// <value>
        /// <c>true</c> if snapping; otherwise, <c>false</c>.
        /// </value>
        public bool SnapToSeries {
            get { return _SnapToSeries.Value; }
            set { _SnapToSeries.Value = value; }
        }

        /// <summary>
        /// Gets a value indicating whether On Axis Crosshair Labels will be displayed
        /// when a crosshair is on the chart.
        /// </summary>
        /// <value>
        /// <c>true</c> if shown; otherwise, <c>false</c>.
        /// </value>
        public bool ShowOnAxisCrosshairLabels
        {
            get { return _ShowOnAxisCrosshairLabels.Value; }
            set { _ShowOnAxisCrosshairLabels.Value = value; }
        }
        
        /// <summary>
        /// Gets a value indicating whether the tooltip is enabled for crosshairs.
        /// </summary>
        /// <value>
        /// <c>true</c> if shown; otherwise, <c>false</c>.
        /// </value>
        public bool ShowCrosshairTooltip {
            get { 
                return _ShowCrosshairTooltip.Value; 
            }
            set {
                _ShowCrosshairTooltip.Value = value;
            }
        }
        
        /// <summary>
        /// Gets a value indicating whether the hairs will end with a ball.
        /// </summary>
        /// <value>
        /// <c>true</c> if teh hairs will end with a track ball; otherwise, <c>false</c>.
        /// </value>
        public bool ShowTrackBall {
            get { 
                return _ShowTrackBall.Value; 
            }
            set {
                _ShowTrackBall.Value = value;
                // Ball and arrow are mutually exclusive, so setting one always sets the other to
                // the opposite; setting ShowTrackBall to false selects the arrow.
                _ShowArrow.Value = !value;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the hairs will end with an arrow.
        /// </summary>
        /// <value>
        /// <c>true</c> if the hairs will end with an arrow; otherwise, <c>false</c>.
        /// </value>
        public bool ShowArrow {
            get { 
                return _ShowArrow.Value; 
            }
            set {
                _ShowArrow.Value = value;
                // Mirror of ShowTrackBall; keeps exactly one end style selected.
                _ShowTrackBall.Value = !value;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Determines the initial indicator.
        /// </summary>
        private void GetInitialIndicator(out bool isBall, out bool isArrow) {
            var crosshairMarkerStyle = _State.CrosshairMarkerStyle;

            // Only Ball and Arrow can be shown. Any other stored value is replaced by the default,
            // and the replacement is written back to state.
            if (crosshairMarkerStyle != CrosshairsMarkerStyle.TRACKBALL && 
                crosshairMarkerStyle != CrosshairsMarkerStyle.MOUSE_POINTER) {
                Log.ErrorFormat("State contains invalid crosshairs indicator type: {0}; falling back to default",
                    crosshairMarkerStyle);
                crosshairMarkerStyle = _State.CrosshairMarkerStyle = _State.DefaultCrosshairsMarkerStyle;
            }
            // The default is checked too, since it may also be neither style; Ball is the last
            // fallback, so one of the two outputs is always true.
            if (crosshairMarkerStyle != CrosshairsMarkerStyle.TRACKBALL &&
                crosshairMarkerStyle != CrosshairsMarkerStyle.MOUSE_POINTER)
            {
                Log.ErrorFormat("State contains invalid default crosshairs indicator type: {0}; falling back to ball",
                    crosshairMarkerStyle);
                crosshairMarkerStyle = _State.CrosshairMarkerStyle = CrosshairsMarkerStyle.TRACKBALL;
            }

            isBall = crosshairMarkerStyle == CrosshairsMarkerStyle.TRACKBALL;
            isArrow = crosshairMarkerStyle == CrosshairsMarkerStyle.MOUSE_POINTER;
        }

        /// <summary>
        /// Applies the current options instance to the drawing tool options.
        /// </summary>
        public override Task ApplyAsync() {
            // Copies every option into state before saving, so the saved state and the chart both
            // get the full set in one pass.
            _State.Crosshair = ShowCrosshairLines;
            _State.SnapToSeries = SnapToSeries;
            _State.ShowOnAxisCrosshairLabels = ShowOnAxisCrosshairLabels;
            _State.ShowCrosshairTooltip = ShowCrosshairTooltip;
            // Only ShowTrackBall is checked, because the setters keep it as the inverse of
            // ShowArrow.
            if (ShowTrackBall) {
                _State.CrosshairMarkerStyle = CrosshairsMarkerStyle.TRACKBALL;
            } else {
                _State.CrosshairMarkerStyle = CrosshairsMarkerStyle.MOUSE_POINTER;
            }

            ((IStateManager)new StateManager()).SaveApplicationState(_State.State);

            // Saving happens before the style is applied; the task that comes back only covers
            // applying the style to the chart, not the save.
            return Services.GetService<IChartingApplication>().ShellViewModel.ChartApplication.Engine.ApplyCrosshairsStyleAsync();
        }

        #endregion
    }
}
