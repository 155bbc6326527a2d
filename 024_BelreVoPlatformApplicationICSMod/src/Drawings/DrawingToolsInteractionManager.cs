/*
 * Tracks which chart drawing mode is on: a single chart tool, crosshairs or zoom. It turns chart
 * events into new drawing series or moves of existing ones. Setting ActiveChartTool switches the
 * chart into trend, pick or pick-point mode through ObjectAction and keeps the observable
 * ActiveDrawingTools collection in step. Crosshairs and zoom are toggled separately, and turning
 * crosshairs on clears the chart tool and vice versa. Pick, pick-point and trend handlers build
 * drawing data with DrawingToolFactory and pass it to the tool bag, then PostDrawingToolProcess
 * either clears the tool or re-arms it while Shift is held. SetIcsChart must be called before any
 * handler that reads _icsChartWrapper, since the constructor leaves it unset.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    using BelreVo.Interop.WelleDorUnicode;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.General.Drawings;
    using BelreVo.Platform.Application.ICS.General.Utilities;
    using BelreVo.Platform.Application.ICS.Model.Logging;
    using BelreVo.Platform.Application.ICS.Model.Services;
    using BelreVo.Platform.Application.ICS.Utilities;
    using log4net;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    public class DrawingToolsInteractionManager : ModelObject
    {
        public static readonly string IsCrosshairActivePropertyName = "IsCrosshairActive";
        public const string ActiveDrawingToolsPropertyName = "ActiveDrawingTools";

        /// <summary>
        /// Not readonly because it is assigned by SetIcsChart after construction. Every handler
        /// that reads the chart dereferences it, so it must be set before chart events arrive.
        /// </summary>
        DrawingToolsIcsChartWrapper _icsChartWrapper;
        readonly IChartWrapper _fdsChartWrapper;
        readonly ControllerStateWrapper _controllerStateWrapper;
        /// <summary>
        /// Used only to restyle crosshairs and update their tooltip in ActivateCrosshairs.
        /// </summary>
        readonly ICS_State _stateForCrosshairsOnly;
        /// <summary>
        /// Maps each EventArgs type to the Func&lt;T, bool&gt; registered for it in the
        /// constructor. The lookup in ApplyFdsChartEvent uses the exact runtime type, so an args
        /// type derived from a registered one finds no handler.
        /// </summary>
        readonly IDictionary<Type, Delegate> _changeHandlersByType = new Dictionary<Type, Delegate>();
        readonly IHostSettingsService _hostSettings;
        /// <summary>
        /// Set by PostDrawingToolProcess when a tool was re-armed because Shift was down. While it
        /// is true, HandleKeyUp deactivates the tool and HandleCancelModeEvent leaves the tool in
        /// place.
        /// </summary>
        bool _addedDrawingToolViaShift;
        private static readonly ILog Log = LogManager.GetLogger(typeof(DrawingToolsInteractionManager));
        ObservableProperty<bool> _isCrosshairActive;
        /// <summary>
        /// Cancel type strings pushed by DeactivateChart before it sends CancelMode.
        /// HandleCancelModeEvent pops the top entry when an incoming cancel matches it.
        /// </summary>
        readonly Stack<string> _expectedCancels = new Stack<string>();
        readonly ObservableCollectionProperty<DrawingTools> _activeDrawingTools;
        /// <summary>
        /// Backing field for ActiveChartTool. ActivateDrawingToolsCustomBody only assigns tools
        /// whose behavior has a chart event type other than None.
        /// </summary>
        DrawingTools? _activeChartTool;

        /// <summary>
        /// Constructor
        /// </summary>
        public DrawingToolsInteractionManager(IChartWrapper fdsChartWrapper, ControllerStateWrapper controllerStateWrapper, IHostSettingsService hostSettings, ICS_State stateForCrosshairsOnly)
        {
            Contract.Requires(fdsChartWrapper != null);
            Contract.Requires(controllerStateWrapper != null);
            Contract.Requires(stateForCrosshairsOnly != null);
            Contract.Requires(hostSettings != null);
            _fdsChartWrapper = fdsChartWrapper;
            _controllerStateWrapper = controllerStateWrapper;
            _stateForCrosshairsOnly = stateForCrosshairsOnly;
            _hostSettings = hostSettings;

            // Registered by args type so that ApplyFdsChartEvent can dispatch drop and text-change
            // events to the matching private handler.
            SetFdsChartEventHandler<ReferenceLineDropEventArgs>(OnReferenceLineDrop);
            SetFdsChartEventHandler<SeriesDropEventArgs>(OnSeriesDrop);
            SetFdsChartEventHandler<AnnotationDropEventArgs>(OnAnnotationDrop);
            SetFdsChartEventHandler<AnnotationTextChangedEventArgs>(OnTextChanged);

            // Must be created before the collection below, because GetActiveTools asks
            // IsDrawingToolActive about Crosshairs, and that reads _isCrosshairActive.Value.
            _isCrosshairActive = CreateProperty(IsCrosshairActivePropertyName, _controllerStateWrapper.IsCrosshairActive);
            // GetActiveTools is a deferred LINQ query, so its result depends on state when it is
            // enumerated. Enumerated before _activeDrawingTools is assigned, IsZoomActive sees
            // null and reports false, and ActiveChartTool is still null. That leaves Crosshairs as
            // the only tool that can start in the collection.
            _activeDrawingTools = CreateCollection<DrawingTools>(ActiveDrawingToolsPropertyName, GetActiveTools());
        }

        /// <summary>
        /// Set IcsChart
        /// </summary>
        /// <param name="icsChartWrapper"></param>
        public void SetIcsChart(DrawingToolsIcsChartWrapper icsChartWrapper)
        {
            Contract.Requires(icsChartWrapper != null);
            _icsChartWrapper = icsChartWrapper;
        }

        /// <summary>
        /// Walks every DrawingTools enum value and keeps those whose feature is available and that
        /// IsDrawingToolActive reports as on.
        /// </summary>
        IEnumerable<DrawingTools> GetActiveTools()
        {
            return Enum.GetValues(typeof(DrawingTools)).Cast<DrawingTools>()
                .Where(dt => dt.IsFeatureAvailable())
                .Where(dt => IsDrawingToolActive(dt));
        }

        public bool IsDrawingToolActive(DrawingTools tool)
        {
            // Tools driven by chart modes are active only when they are the current
            // ActiveChartTool. Of the rest, only Crosshairs and Zoom have their own state, and
            // every other value reports false.
            if (DrawingToolBehaviors.GetBehavior(tool).ChartEventType != AlvatecChartEventType.None)
            {
                return ActiveChartTool != null && tool == ActiveChartTool.Value;
            }
            else
            {
                switch (tool)
                {
                    case DrawingTools.Crosshairs:
                        return IsCrosshairActive;
                    case DrawingTools.Zoom:
                        return IsZoomActive();
                    default:
                        return false;
                }
            }
        }

        /// <summary>
        /// Determines if the crosshair is active
        /// </summary>
        public bool IsCrosshairActive
        {
            get
            {
                return _isCrosshairActive.Value;
            }
            private set
            {
                // The property may only mirror the controller state. ActivateCrosshairs therefore
                // writes _controllerStateWrapper first and this property second, and reversing
                // that order would throw here.
                if (value != _controllerStateWrapper.IsCrosshairActive)
                {
                    throw new ArgumentException("IsCrosshairActive is out of sync with Application State.");
                }
                _isCrosshairActive.Value = value;
            }
        }

        /// <summary>
        /// Stores the typed Func under typeof(T). Registering the same args type again replaces the
        /// earlier handler.
        /// </summary>
        private void SetFdsChartEventHandler<T>(Func<T, bool> onChanged) where T : EventArgs
        {
            var handlerType = typeof(T);
            _changeHandlersByType[handlerType] = onChanged;
        }

        /// <summary>
        /// Callers must supply the concrete args type as T. If a ReferenceLineDropEventArgs is
        /// passed typed as EventArgs, the lookup by runtime type succeeds. However, the stored
        /// Func&lt;ReferenceLineDropEventArgs, bool&gt; cannot be cast to Func&lt;EventArgs,
        /// bool&gt;, so the InvalidCastException below is thrown. A null evtArgs fails at GetType.
        /// </summary>
        public void ApplyFdsChartEvent<T>(T evtArgs) where T : EventArgs
        {
            var argsType = evtArgs.GetType();
            Delegate onChanged;
            if (!_changeHandlersByType.TryGetValue(argsType, out onChanged))
            {
                throw new ArgumentException("Applied an unregistered change event.", nameof(evtArgs));
            }
            var onChangedFunc = onChanged as Func<T, bool>;
            if (onChangedFunc == null)
            {
                throw new InvalidCastException("Registered event handler is not the expected type.");
            }

            var handled = onChangedFunc(evtArgs);
        }

        private bool OnReferenceLineDrop(ReferenceLineDropEventArgs evtArgs)
        {
            // A missing series or one that is not a reference-line series yields false. Otherwise
            // the series itself decides whether the drop was handled.
            var referenceLineSeries = _icsChartWrapper.Chart.GetSeries(evtArgs.SeriesName) as IReferenceLineSeries;

            if (referenceLineSeries == null)
            {
                return false;
            }

            return referenceLineSeries.HandleDrop(evtArgs);
        }

        private bool OnSeriesDrop(SeriesDropEventArgs evtArgs)
        {
            // Only series that implement IMovableSeries can be moved. Any other series, or a
            // missing one, returns false without change.
            var movableSeries = _icsChartWrapper.Chart.GetSeries(evtArgs.SeriesName) as IMovableSeries;

            if (movableSeries == null)
            {
                return false;
            }

            movableSeries.SeriesMoved(evtArgs);

            return true;
        }

        private bool OnAnnotationDrop(AnnotationDropEventArgs evtArgs)
        {
            var textSeries = _icsChartWrapper.Chart.GetSeries(evtArgs.SeriesName) as TextBoxSeries;

            if (textSeries == null)
            {
                return false;
            }

            // Intraday charts convert the dropped x value using the host time zone, and all other
            // frequencies use UTC. The same choice is made in HandlePickEvent.
            var timeZoneToConvertFrom = TimeZoneInfo.Utc;
            if (IsChartIntraday())
            {
                timeZoneToConvertFrom = _hostSettings.TimeZone;
            }
            var textData = textSeries.GetTextBoxData();
            var xValueAsList = new List<object>() { evtArgs.XValue };
            // The add flag comes from the FdsChartAddFlagAttribute on the text box's date data
            // type. It tells DenormalizeDateTimeValues how to turn the chart's x value back into a
            // date.
            var addFlagSeriesToCreate = textData.GetDateDataType().GetAttribute<FdsChartAddFlagAttribute>().Flag;
            var unNormalizedValue = xValueAsList.DenormalizeDateTimeValues(addFlagSeriesToCreate, timeZoneToConvertFrom).ToList();
            // One input value must come back as exactly one value. Any other count means the
            // conversion failed, and the exception is raised before the series is moved.
            if (unNormalizedValue.Count != 1)
            {
                throw new InvalidOperationException("Unable to denormalize DateTime values.");
            }
            var xDateValue = unNormalizedValue[0].Convert<DateTime>();
            var yValue = evtArgs.YValue.Convert<double>();
            textSeries.Moved(xDateValue, yValue);
            return true;
        }

        private bool OnTextChanged(AnnotationTextChangedEventArgs evtArgs)
        {
            // Any series implementing ITextChanged receives the new text. A missing or non-text
            // series returns false.
            var textChanged = _icsChartWrapper.Chart.GetSeries(evtArgs.SeriesName) as ITextChanged;

            if (textChanged != null)
            {
                textChanged.TextChanged(evtArgs.Text);
                return true;
            }

            return false;
        }

        public void HandleKeyUp()
        {
            // Acts only when the last placement re-armed the tool because Shift was held.
            // Releasing the key then ends multi-placement, because deactivation goes through
            // ActiveChartTool = null, which sends CancelMode to the chart.
            if (!_addedDrawingToolViaShift)
            {
                return;
            }
            if (ActiveChartTool != null)
            {
                DeactivateDrawingTool(ActiveChartTool.Value);
            }
            _addedDrawingToolViaShift = false;
        }

        /// <summary>
        /// Handle a change of target y axis for a series on a chart.  This is the internal logic.
        /// Handle an entry in the log that a target axis change was made event.
        /// </summary>
        /// <param name="series"></param>
        /// <param name="oldAxis"></param>
        /// <param name="newAxis"></param>
        public void HandleAxisChangedEvent(string series, string oldAxis, string newAxis)
        {
            // Only two-point drawing series react to an axis change. Any other series, or a name
            // not on the chart, is ignored.
            var twoPointSeries = _icsChartWrapper.Chart.GetSeries(series) as TwoPointDrawingSeries;
            if (twoPointSeries != null)
            {
                twoPointSeries.OnChartMovedAxis();
            }
        }

        /// <summary>
        /// Handle a pick event, as well as ticker data 
        /// Called by event bridge when a pick event occurs (user clicked on a series in a chart while in pick mode).
        /// </summary>
        /// <param name="daData">the claimed pick string, gibberish lifted right out of the SC</param>
        /// <param name="plotName">Name of the plot that was picked</param>
        /// <param name="seriesName">Name of the series that was picked</param>
        /// <param name="toolBag"></param>
        /// <param name="stateForAddingSeries">State to inject into the wrapper used to add new chart series</param>
        public bool HandlePickEvent(IList<string> daData, string plotName, string seriesName, IDrawingToolBag toolBag, ICS_State stateForAddingSeries)
        {
            Contract.Requires(toolBag != null);
            Contract.Requires(stateForAddingSeries != null);

            var handled = false;
            // Copied once so that every check below sees the same tool, even if ActiveChartTool
            // changes during the calls made here.
            var staticTool = ActiveChartTool;
            if (staticTool != null)
            {
                var tool = staticTool.Value;

                if (tool.IsPickBasedTool())
                {
                    // Can't add drawing tools to itself
                    if((_icsChartWrapper.Chart.GetSeries(seriesName) is DrawingSeries))
                    {
                        // Returning here skips PostDrawingToolProcess, so the tool stays armed for
                        // another pick.
                        return false;
                    }

                    int pickPoint;
                    // The second entry of daData must parse as the index of the picked point. An
                    // IList with fewer than two entries throws from the indexer before this check.
                    if (!int.TryParse(daData[1], out pickPoint))
                    {
                        throw new ArgumentException("We didn't get a series point from the chart or something or other!!");
                    }

                    // Starts from the value of NA.Val cast to double. Only FibonacciTime replaces
                    // it with the picked point's x value.
                    var xval = (double)NA.Val;

                    if (tool == DrawingTools.FibonacciTime)
                    {
                        try
                        {
                            var xField = _icsChartWrapper.Chart.GetSeries(seriesName).GetDefaultPrimaryDataSource().X.Name;
                            // Reads the name of the picked series' default x field, then asks the
                            // chart for the point at pickPoint via "GetPoint", passing the index
                            // through an ActionFlags cast. The first returned element is converted
                            // to double. If either caught exception occurs, xval keeps its
                            // starting value.
                            xval = _fdsChartWrapper.ObjectAction<object[]>(xField, (ActionFlags)pickPoint, "GetPoint", null)[0].Convert<double>();
                        }
                        catch (NullReferenceException ex)
                        {
                            Log.Error(ex.InnerException);
                        }
                        catch (InvalidCastException ex)
                        {
                            Log.Error(ex.InnerException);
                        }
                    }

                    // Date for daily and other non-intraday charts, DateTime for intraday. This
                    // type feeds both the factory and the add-flag lookup below.
                    var dateType = GetDateDataType();
                    var toolData = DrawingToolFactory.CreateSeriesDataFromToolAndChartData(tool, plotName, seriesName, dateType);
                    var timeZoneToConvertFrom = TimeZoneInfo.Utc;
                    if (IsChartIntraday())
                    {
                        timeZoneToConvertFrom = _hostSettings.TimeZone;
                    }

                    // Text-box data needs its anchor time as a real DateTime. The x value is
                    // converted back in the same way as in OnAnnotationDrop, and the date type is
                    // stored with it.
                    if (toolData is SeriesTextBoxDrawingData)
                    {
                        var xValueAsList = new List<object>() { xval };
                        var addFlagSeriesToCreate = dateType.GetAttribute<FdsChartAddFlagAttribute>().Flag;
                        var unNormalizedValue = xValueAsList.DenormalizeDateTimeValues(addFlagSeriesToCreate, timeZoneToConvertFrom).ToList();
                        if (unNormalizedValue.Count != 1)
                        {
                            throw new InvalidOperationException("Unable to denormalize DateTime values.");
                        }
                        (toolData as SeriesTextBoxDrawingData).UtcPointDateTime = unNormalizedValue[0].Convert<DateTime>();
                        (toolData as SeriesTextBoxDrawingData).SetDateDataType(dateType);
                    }

                    // The factory can return null for a tool it cannot build data for. The
                    // text-box branch above is skipped in that case because the is test is false
                    // for null.
                    if (toolData == null)
                    {
                        Log.Warn(string.Format("Could not instantiate a drawing data object for tool: {0}", tool.ToString()));
                        return false;
                    }

                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "AddDrawingTool", () =>
                        new
                        {
                            DrawingTool = toolData.ToolType.GetAttribute<DisplayDescriptionAttribute>().Description,
                            GuiFilePath = _icsChartWrapper.Chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                            ChartType = _icsChartWrapper.Chart.ChartTypeBehaviorKey
                        });
                    // The new series is created with the state passed in by the caller, not with
                    // _stateForCrosshairsOnly.
                    toolBag.AddDrawingToolToChart(toolData, stateForAddingSeries);
                }

                // Runs for any active tool, including one that is not pick-based and added
                // nothing. The tool is therefore cleared, or re-armed under Shift, after every
                // pick while a tool is active.
                PostDrawingToolProcess();
                handled = true;
            }

            return handled;
        }

        /// <summary>
        /// Handle a pickpoint event, as well as ticker data
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="xCoord">The x coordinate of the pick point.</param>
        /// <param name="yCoord">The y coordinate of the pick point.</param>
        /// <param name="yAxisNum">The target y axis of the pick point.</param>
        /// <param name="toolBag">Container with methods to create the actual drawing tool series.</param>
        /// <param name="stateForAddingSeries">The state of the chart to inject into the new drawing tool series.</param>
        /// <param name="intradayTimeZone">The intraday time zone.</param>
        public void HandlePickPointEvent(string plotName, double xCoord, double yCoord,
            string yAxisNum, IDrawingToolBag toolBag, ICS_State stateForAddingSeries, TimeZoneInfo intradayTimeZone)
        {
            Contract.Requires(toolBag != null);
            Contract.Requires(stateForAddingSeries != null);
            Contract.Requires(intradayTimeZone != null);

            // Without an active tool the event is dropped, and PostDrawingToolProcess is not
            // reached.
            var staticTool = ActiveChartTool;
            if (staticTool == null)
            {
                return;
            }

            var tool = staticTool.Value;
            var timeZoneToConvertFrom = TimeZoneInfo.Utc;

            if (IsChartIntraday())
            {
                // Unlike pick and drop handling, the intraday time zone here comes from the caller
                // rather than from host settings.
                timeZoneToConvertFrom = intradayTimeZone;
            }

            if (tool.IsPickPointBasedTool())
            {
                // The chart mode and date type let the factory turn raw coordinates into a
                // single-point drawing on the given y axis.
                var mode = _icsChartWrapper.GetMode();
                var dateDataType = GetDateDataType();
                var drawingData = DrawingToolFactory.CreateSinglePointTickerBasedDataFromChartData(tool,
                   plotName, xCoord, yCoord, yAxisNum, mode, timeZoneToConvertFrom, dateDataType);

                // A null result adds nothing, but the method still falls through to
                // PostDrawingToolProcess below.
                if (drawingData != null)
                {
                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "AddDrawingTool", () =>
                      new
                      {
                          DrawingTool = drawingData.ToolType.GetAttribute<DisplayDescriptionAttribute>().Description,
                          GuiFilePath = _icsChartWrapper.Chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                          ChartType = _icsChartWrapper.Chart.ChartTypeBehaviorKey
                      });
                    toolBag.AddDrawingToolToChart(drawingData, stateForAddingSeries);
                }
            }

            // Reached whenever a tool is active, whether or not it was pick-point based.
            PostDrawingToolProcess();
        }

        public void HandleTrendEvent(string plotName, string seriesName, string data,
            string axisNum, IDrawingToolBag toolBag, ICS_State stateForAddingSeries, TimeZoneInfo intradayTimeZone)
        {
            Contract.Requires(toolBag != null);
            Contract.Requires(stateForAddingSeries != null);
            Contract.Requires(intradayTimeZone != null);

            var staticTool = ActiveChartTool;
            if (staticTool == null)
            {
                return;
            }

            var tool = staticTool.Value;

            // Only trendline-based tools consume the two-point data. For any other active tool the
            // method only runs PostDrawingToolProcess.
            if (tool.IsTrendlineBasedTool())
            {
                var timeZoneToConvertFrom = TimeZoneInfo.Utc;

                if (IsChartIntraday())
                {
                    timeZoneToConvertFrom = intradayTimeZone;
                }

                var mode = _icsChartWrapper.GetMode();
                var dateDataType = GetDateDataType();
                // The raw data string and axis number from the chart are passed to the factory
                // together with mode, time zone and date type to build the two-point drawing.
                var drawingData = DrawingToolFactory.CreateTwoPointTickerDataFromChartData(tool,
                    plotName, seriesName, data, mode, axisNum, timeZoneToConvertFrom, dateDataType);

                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "AddDrawingTool", () =>
                   new
                   {
                       DrawingTool = drawingData.ToolType.GetAttribute<DisplayDescriptionAttribute>().Description,
                       GuiFilePath = _icsChartWrapper.Chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                       ChartType = _icsChartWrapper.Chart.ChartTypeBehaviorKey
                   });
                toolBag.AddDrawingToolToChart(drawingData, stateForAddingSeries);

                // set crosshair enabled attribute seperately as catastrophe ensues otherwise
                if (_controllerStateWrapper.IsCrosshairActive)
                {
                    // Re-sends the crosshair attribute at root level and then raises a refresh
                    // event, but only while controller state says crosshairs are on.
                    _fdsChartWrapper.SetAttribute(String.Empty, SetFlags.SET_ROOT_FLAG, "CrosshairsEnabled", "True");
                    _icsChartWrapper.Chart.RaiseChartEvent(new RefreshALVATECChart());
                }
            }

            PostDrawingToolProcess();
        }

        private DataType GetDateDataType()
        {
            // Intraday charts carry time of day, so they use DateTime. Every other frequency uses
            // Date.
            return IsChartIntraday() ? DataType.DateTime : DataType.Date;
        }

        public void PostDrawingToolProcess()
        {
            // Nothing to finish if no tool is active, for example after crosshairs or zoom cleared
            // it.
            if (ActiveChartTool == null)
            {
                return;
            }

            // Check if shift key is pressed, this would indicate a drawing tool is being added with the keyboard and
            // should the mouse cursor be dragged, the drawing tool should be added at multiple xvalues. Instead, the
            // requirement is to add the drawing single point at a time with the shift key.
            if (KeyboardUtilities.GetKeyState(KeyboardUtilities.Keys.Shift) < 0)
            {
                // Setting the same tool again only calls ActivateChart, putting the chart back
                // into the tool's mode. It pushes no expected cancel and leaves the collection
                // unchanged, so the next click adds another drawing.
                ActivateDrawingTool(ActiveChartTool.Value);
                _addedDrawingToolViaShift = true;
                return;
            }
            // Clearing the tool pushes an expected cancel, sends CancelMode and removes the tool
            // from ActiveDrawingTools.
            ActiveChartTool = null;
        }

        /// <summary>
        /// Determine if chart is intraday
        /// </summary>
        /// <returns>Chart is intraday</returns>
        private bool IsChartIntraday()
        {
            // Only an Intraday frequency counts. This one test picks both the date type and the
            // time zone used in the conversions above.
            return _icsChartWrapper.Chart.Frequency.Type == FrequencyType.Intraday;
        }

        /// <summary>
        /// Handles exiting the chart drawing modes.
        /// </summary>
        /// <param name="args"></param>
        public void HandleCancelModeEvent(CancelModeEventArgs args)
        {
            Contract.Requires(args != null);

            var cancelType = args.CancelType;
            // When switching from one drawing tool mode to another,
            // a cancel event is fired for the first mode.
            // It should ignore that cancel event and not exit the new mode.
            if (!_expectedCancels.Any() || _expectedCancels.Peek() != cancelType)
            {
                // a user hitting escape should stop adding the tool
                if (!_addedDrawingToolViaShift)
                {
                    // Kept while Shift-placement is in progress, so a cancel during that phase
                    // does not drop the tool. HandleKeyUp ends it instead.
                    ActiveChartTool = null;
                }
                return;
            }
            _expectedCancels.Pop();
        }

        private void PushExpectedCancel(DrawingTools tool)
        {
            var behavior = DrawingToolBehaviors.GetBehavior(tool);
            if (behavior.ChartEventType == AlvatecChartEventType.Trend)
            {
                _expectedCancels.Push("DRAGMODE_TREND");
            }
            else if (behavior.ChartEventType == AlvatecChartEventType.Pick)
            {
                _expectedCancels.Push("DRAGMODE_PICK");
            }
            else if (behavior.ChartEventType == AlvatecChartEventType.PickPoint)
            {
                _expectedCancels.Push("DRAGMODE_PICKPOINT");
            }
        }

        private void DeactivateChart(DrawingTools tool)
        {
            // Tools whose behavior has no chart event type push nothing and send nothing. The
            // expected cancel is pushed before CancelMode is sent, so it is already on the stack
            // when the chart's cancel for this mode is handled.
            var behavior = DrawingToolBehaviors.GetBehavior(tool);
            if (behavior.ChartEventType == AlvatecChartEventType.Trend)
            {
                _expectedCancels.Push("DRAGMODE_TREND");
                SwitchToTrendlineMode(false, string.Empty, false);
            }
            else if (behavior.ChartEventType == AlvatecChartEventType.Pick)
            {
                _expectedCancels.Push("DRAGMODE_PICK");
                SwitchToPickMode(false, string.Empty);
            }
            else if (behavior.ChartEventType == AlvatecChartEventType.PickPoint)
            {
                _expectedCancels.Push("DRAGMODE_PICKPOINT");
                SwitchToPickPointMode(false, string.Empty);
            }
        }

        private void ActivateChart(DrawingTools tool)
        {
            // Puts the chart into the mode that matches the tool's event type, with the tool's
            // cursor. Tools whose behavior has no chart event type are ignored.
            var behavior = DrawingToolBehaviors.GetBehavior(tool);
            if (behavior.ChartEventType == AlvatecChartEventType.Trend)
            {
                SwitchToTrendlineMode(true, behavior.CursorName, behavior.DrawAsRect);
            }
            else if (behavior.ChartEventType == AlvatecChartEventType.Pick)
            {
                SwitchToPickMode(true, behavior.CursorName);
            }
            else if (behavior.ChartEventType == AlvatecChartEventType.PickPoint)
            {
                SwitchToPickPointMode(true, behavior.CursorName);
            }
        }

        void SwitchToPickMode(bool pick, string cursorName)
        {
            if (pick)
            {
                _fdsChartWrapper.ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, "SYS_PICK", cursorName);
            }
            else
            {
                _fdsChartWrapper.ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, "CancelMode", String.Empty);
            }
        }

        void SwitchToTrendlineMode(bool trend, string cursorName, bool drawAsRect)
        {
            if (trend)
            {
                // The behavior's DrawAsRect flag chooses the box drawing mode over the trendline
                // mode. Both use the same cursor argument.
                _fdsChartWrapper.ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, drawAsRect ? "SYS_DRAWBOX" : "SYS_TRENDLINE", cursorName);
            }
            else
            {
                _fdsChartWrapper.ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, "CancelMode", String.Empty);
            }
        }

        void SwitchToPickPointMode(bool pickPoint, string cursorName)
        {
            if (pickPoint)
            {
                _fdsChartWrapper.ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, "SYS_PICKPOINT", cursorName);
            }
            else
            {
                _fdsChartWrapper.ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, "CancelMode", String.Empty);
            }
        }

        /// <summary>
        /// Handles updating the collection of active tools
        /// </summary>
        /// <param name="tool">Tool to update multiselection status</param>
        /// <param name="isActive">Tool activation state)</param>      
        private void OnToolActivationStateChanged(DrawingTools tool, bool isActive)
        {
            // Keeps the collection free of duplicates. Adding a tool already present or removing
            // one that is absent does nothing, so callers may report the same state twice.
            if (isActive && !_activeDrawingTools.Contains(tool))
            {
                _activeDrawingTools.Add(tool);
            }
            else if (!isActive && _activeDrawingTools.Contains(tool))
            {
                _activeDrawingTools.Remove(tool);
            }
        }

        /// <summary>
        /// Gets the ActiveDrawingTools property
        /// </summary>
        public NotifyingReadOnlyObservableCollection<DrawingTools> ActiveDrawingTools => _activeDrawingTools.Value;

        /// <summary>
        /// Determines if the zoom is active
        /// </summary>
        /// <returns>bool</returns>
        public bool IsZoomActive()
        {
            // The null check matters during construction, when GetActiveTools runs before
            // _activeDrawingTools is assigned.
            return _activeDrawingTools != null && _activeDrawingTools.Contains(DrawingTools.Zoom);
        }

        /// <summary>
        /// Sets zoom.
        /// </summary>
        /// <param name="active">Zoom activation state.</param>
        private void SetZoomActive(bool active)
        {
            if (active && !_activeDrawingTools.Contains(DrawingTools.Zoom))
            {
                _activeDrawingTools.Add(DrawingTools.Zoom);
            }
            else if (!active && _activeDrawingTools.Contains(DrawingTools.Zoom))
            {
                _activeDrawingTools.Remove(DrawingTools.Zoom);
            }
        }

        /// <summary>
        /// This function activates or deactivates zoom
        /// </summary>
        /// <param name="activate">bool</param>
        private void ActivateZoom(bool activate)
        {
            // Only change the state if it's different from the current state
            if (activate == IsZoomActive())
            {
                return;
            }

            // Updated first so that the IsZoomActive test below sees the new state.
            SetZoomActive(activate);

            if (!IsZoomActive())
            {
                // On deactivation the chart is told to unzoom before zooming is disabled, so the
                // view returns to its full range.
                this._fdsChartWrapper.ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, "MENU", "SYS_UNZOOM");
            }

            _icsChartWrapper.Chart.SetZoomEnabled(activate);
            OnToolActivationStateChanged(DrawingTools.Zoom, activate);
        }

        /// <summary>
        /// Called by the ICS control after the user selects a given drawing tool in the UI
        /// or as cancel drawing tool (mode exit)
        /// </summary>
        /// <param name="tool">FDS chart tool chunk name AKA drawing tool name.</param>       
        public void ActivateDrawingTool(DrawingTools tool)
        {
            ActivateDrawingToolsCustomBody(tool, true);
        }

        /// <summary>
        /// Called by the ICS control after the user selects a given drawing tool in the UI
        /// or as cancel drawing tool (mode exit)
        /// </summary>
        /// <param name="tool">FDS chart tool chunk name AKA drawing tool name.</param>       
        public void DeactivateDrawingTool(DrawingTools tool)
        {
            ActivateDrawingToolsCustomBody(tool, false);
        }

        /// <summary>
        /// Allows for resetting back to a zoomed-out chart
        /// </summary>
        public void DeactivateActiveToolAndZoom()
        {
            if (ActiveChartTool != null)
            {
                DeactivateDrawingTool(ActiveChartTool.Value);
            }
            // Zoom is always switched off, even when it was not on. In that case ActivateZoom
            // returns early.
            DeactivateDrawingTool(DrawingTools.Zoom);
        }

        /// <summary>
        /// Activates or deactivates a given drawing tool because the new way of called the methods has no body
        /// </summary>
        /// <param name="tool">FDS chart drawing tool name.</param>
        /// <param name="activate">Activate <c>true</c> or Deactivate <c>false</c>.</param>
        private void ActivateDrawingToolsCustomBody(DrawingTools tool, bool activate)
        {
            var behavior = DrawingToolBehaviors.GetBehavior(tool);
            // Mode tools replace any current tool when activated. Deactivating one only clears it
            // if it is the current tool, so deactivating another tool has no effect.
            if (behavior.ChartEventType != AlvatecChartEventType.None)
            {
                if (activate)
                {
                    ActiveChartTool = tool;
                }
                else if (ActiveChartTool == tool)
                {
                    ActiveChartTool = null;
                } 
            }
            else if(tool == DrawingTools.Crosshairs)
            {
                if (activate)
                {
                    // Crosshairs and a chart tool are not kept on together, so the tool is cleared
                    // before crosshairs are turned on.
                    ActiveChartTool = null;
                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "CrosshairsEnabled", () =>
                       new
                       {
                           GuiFilePath = _icsChartWrapper.Chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                           ChartType = _icsChartWrapper.Chart.ChartTypeBehaviorKey
                       });
                }
                ActivateCrosshairs(activate);
            }
            else if(tool == DrawingTools.Zoom)
            {
                if (activate)
                {
                    // The current chart tool is cleared before zoom turns on. Tools with no chart
                    // event type other than Crosshairs and Zoom fall through all branches and are
                    // ignored.
                    ActiveChartTool = null;
                }
                ActivateZoom(activate);
            }
        }

        private void ActivateCrosshairs(bool activate)
        {
            // Returns when controller state already matches the request, so a repeated call
            // restyles nothing and sends no attributes.
            if (_controllerStateWrapper.IsCrosshairActive == activate)
            {
                return;
            }

            _controllerStateWrapper.IsCrosshairActive = activate;

            IsCrosshairActive = activate;

            // Styling runs after both flags are updated, so the styleset reads the new crosshair
            // state.
            _stateForCrosshairsOnly.GetStyleset().DoCrosshairStyling();
            _stateForCrosshairsOnly.GetStyleset().UpdateCrosshairsTooltip();

            // setting to false explicitly because infopanel triggers it on if the account allows.
            if (!activate)
            {
                // Both attributes are sent in one batch: crosshairs off and tooltips back on. The
                // refresh that follows redraws the chart so the crosshair tooltip disappears.
                this._fdsChartWrapper.SetAttributes(String.Empty, SetFlags.SET_BATCH_FLAG,
                                                    new Dictionary<string, string>() { { "CrosshairsEnabled", "false" }, { "ToolTips", "true" } });

                // Refreshes ICS chart to ensure tooltip is removed
                _icsChartWrapper.Chart.RaiseChartEvent(new RefreshALVATECChart());
            }
            else
            {
                // Clearing the tool here cannot loop back into this method. The setter's null
                // branch only deactivates the chart mode.
                ActiveChartTool = null;
            }

            // Snap mode for drawing tools is refreshed after each crosshair change.
            _icsChartWrapper.Chart.SetDrawingToolsSnapMode();

            OnToolActivationStateChanged(DrawingTools.Crosshairs, activate);
        }

        /// <summary>
        /// Set the active chart tool.
        /// </summary>
        public DrawingTools? ActiveChartTool
        {
            get
            {
                return _activeChartTool;
            }

            set
            {
                // Clearing with no tool set does nothing.
                if (value == null)
                {
                    if (_activeChartTool == null)
                        return;

                    var oldTool = _activeChartTool.Value;
                    // The field is cleared before the chart leaves its mode, so code that reads
                    // ActiveChartTool during DeactivateChart already sees null.
                    _activeChartTool = null;
                    DeactivateChart(oldTool);
                    OnToolActivationStateChanged(oldTool, false);
                    return;
                }

                if (_activeChartTool != null)
                {
                    if (_activeChartTool.Value == value.Value)
                    {
                        // Setting the same tool again only re-sends its chart mode.
                        // PostDrawingToolProcess relies on this to re-arm a tool while Shift is
                        // held.
                        ActivateChart(_activeChartTool.Value);
                        return;
                    }
                    else
                    {
                        var oldTool = _activeChartTool.Value;
                        // The old mode is cancelled first, which pushes its expected cancel. The
                        // new tool is then stored and activated, and the collection swaps the old
                        // entry for the new one.
                        DeactivateChart(oldTool);
                        _activeChartTool = value;
                        OnToolActivationStateChanged(oldTool, false);
                        ActivateChart(_activeChartTool.Value);
                        OnToolActivationStateChanged(_activeChartTool.Value, true);
                    }
                }
                else
                {
                    if (IsCrosshairActive)
                    {
                        // Starting a tool from the idle state turns crosshairs off first.
                        // ActivateCrosshairs(false) does not touch ActiveChartTool, so the
                        // assignment below is not disturbed.
                        ActivateCrosshairs(false);
                    }
                    _activeChartTool = value;
                    ActivateChart(_activeChartTool.Value);
                    OnToolActivationStateChanged(_activeChartTool.Value, true);
                }
            }
        }
    }
}
