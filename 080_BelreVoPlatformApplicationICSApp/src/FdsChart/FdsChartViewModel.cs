/*
 * Wraps a chart control for the application. It forwards the control's user events to the engine's
 * current chart proxy, and it holds off redraws while the formatter is open or a state-volatile
 * operation runs. It also builds the right-click menu, reads and sets crosshair label attributes,
 * and syncs formatter edits back through checkpoints. Formatter open, apply and close must arrive
 * in that order: open takes a synchronization block and starts a checkpoint, apply swaps
 * checkpoints, and close releases both. Instances built from the property-library constructor have
 * no engine proxy, so anything that reaches the current chart proxy depends on the engine
 * constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.FdsMenus;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    /// <summary>
    /// Redraw state is held in two fields, the formatter status and the state-volatile flag, and
    /// both are checked by TryRefresh. Event subscriptions made in the constructors and by the
    /// operation manager are undone in Dispose.
    /// </summary>
    public sealed class FdsChartViewModel : FdsChartObjectViewModel
    {
        //This is the view-engine-specific constructor
        public FdsChartViewModel(IServiceProvider services, EngineProxy engine) : base(services, String.Empty)
        {
            // The engine is required because it supplies the current chart, the property library
            // and the chart proxy that every forwarded event reaches.
            if (engine == null) { throw new ArgumentNullException("engine"); }

            // Lazy, so the transformed property is only created the first time
            // RightClickMenuViewModel is read. It then follows the engine's current-chart property
            // and builds a new menu view model for each chart.
            _rightClickMenuViewModel = new Lazy<TransformedProperty<ChartProxy, FdsChartMenuViewModel>>(
                () => TransformProperty<ChartProxy, FdsChartMenuViewModel>(ICS_Engine.CurrentChartPropertyName, engine,
                                        chart => new FdsChartMenuViewModel(chart, this, Services)));

            //Setup PropertyLibrary stuff
            Task propLibRequest = engine.EnsureInitializedAsync();
            // The property library is attached only if EnsureInitializedAsync completes
            // successfully, and the continuation runs on the UI thread. If the task faults or is
            // cancelled, no property-library events are hooked.
            Services.GetService<ICoordinator>().ContinueOnUI(propLibRequest, () => OnPropertyLibraryInitialized(engine.PropertyLibraryProx),
                                                             TaskContinuationOptions.OnlyOnRanToCompletion);

            //Setup events
            AddOperationCallbacks();
            // Only this constructor hooks the chart wrapper events, so only engine-backed
            // instances forward control events to the chart proxy.
            HookFdsChartWrapperEvents();

            // Once this is set, OnPropertyLibraryInitialized also pushes every current property
            // value to the chart. It also gives _currentChartProx its source.
            _engineProx = engine;

            _timer = Services.GetServiceOrThrow<IStartupTimer>(IcsApplicationStrings.TimerServiceRequiredError);
        }

        //This is the constructor for getting a property-library-specific view model. 
        public FdsChartViewModel(IServiceProvider services, FdsChartPropertyLibraryProxy propertyLibrary)
            : base(services, String.Empty)
        {
            // Unlike the engine constructor, this one hooks no wrapper events and leaves
            // _engineProx null.
            if (propertyLibrary == null) { throw new ArgumentNullException("propertyLibrary"); }
            
            AddOperationCallbacks();
            // Called synchronously here because the library is already available. With _engineProx
            // null, the full value sync is skipped.
            OnPropertyLibraryInitialized(propertyLibrary);

            _timer = Services.GetServiceOrThrow<IStartupTimer>(IcsApplicationStrings.TimerServiceRequiredError);
        }

        /// <summary>
        /// Connecting to and disconnecting from a view by label is not supported by either
        /// construction path.
        /// </summary>
        protected override void ConnectToViewCore(String label)
        {
            throw new NotSupportedException();
        }

        protected override void DisconnectFromViewCore()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Reports the page object type of the base class's view.
        /// </summary>
        protected override ObjectType ViewObjectType
        {
            get { return ObjectType.FC_PAGE; }
        }

        /// <summary>
        /// Both constructors register these callbacks, and Dispose removes the same three
        /// delegates.
        /// </summary>
        void AddOperationCallbacks()
        {
            IOperationManager opMgr = Services.GetServiceOrThrow<IOperationManager>();

            opMgr.AddBehaviorDoneCallback(OperationBehavior.RequiresRedraw, OnRequiresRefreshEnd);
            opMgr.AddBehaviorCallbacks(OperationBehavior.StateVolatile, OnStateVolatileBegin, OnStateVolatileEnd);
        }


        /// <summary>
        /// Skips the redraw while the formatter is OPENED or a state-volatile operation is running.
        /// Either condition alone is enough to suppress it.
        /// </summary>
        public void TryRefresh()
        {
            // formatter enabled, state not actively changing
            if (_formatterStatus != FormatterStatus.OPENED && !_isInStateVolatileOperation)
            {
                FdsChartWrapper.Refresh();
            }
        }

        /// <summary>
        /// The wrapper block and the flag are both set, so that a TryRefresh during the operation
        /// does nothing.
        /// </summary>
        void OnStateVolatileBegin()
        {
            // pause UI and renders until we know it's safe to render.
            FdsChartWrapper.BlockRefreshes = true;
            _isInStateVolatileOperation = true;
        }

        /// <summary>
        /// The flag must be cleared before TryRefresh, or TryRefresh would still see the volatile
        /// state and skip the redraw.
        /// </summary>
        void OnStateVolatileEnd()
        {
            FdsChartWrapper.BlockRefreshes = false;
            _isInStateVolatileOperation = false;

            TryRefresh();
        }

        /// <summary>
        /// Refreshes directly instead of through TryRefresh, so the formatter and volatile checks
        /// do not apply here.
        /// </summary>
        void OnRequiresRefreshEnd()
        {
            // PropertyCollectionViewModel.SetSilently blocks the renders
            // if / when there are no observables active. 
            FdsChartWrapper.Refresh();
        }

        /// <summary>
        /// Can run on the UI continuation after the engine initializes, or directly from the
        /// property-library constructor.
        /// </summary>
        void OnPropertyLibraryInitialized(FdsChartPropertyLibraryProxy propertyLibrary)
        {
            //Once we have the prop library, set it and setup events. 
            PropertyLibrary = propertyLibrary;
            HookPropertyLibraryEvents();

            //But in the case where we were construced with the constructor
            //that connects to the engine, we need to not only hook these events,
            //but also set all the current values, which will sync up the UI with the engine. 
            if (_engineProx != null)
            {
                // Pushes every current property value to the chart so that it starts from the
                // engine's state.
                _engineProx.PropertyLibraryProx.SetAllPropertiesCurrentValuesToFdsChart();
            }
        }

        /// <summary>
        /// Does nothing while no library is attached, which covers a Dispose before the
        /// asynchronous initialization finished.
        /// </summary>
        void ManagePropertyLibraryEvents(Boolean unhookEvents)
        {
            if (PropertyLibrary == null) { return; }

            if (unhookEvents)
            {
                PropertyLibrary.SetPropertiesToFdsChart -= OnSetPropertiesToFdsChart;
                PropertyLibrary.RemovePropertiesFromFdsChart -= OnRemovePropertiesFromFdsChart;
                return;
            }

            PropertyLibrary.SetPropertiesToFdsChart += OnSetPropertiesToFdsChart;
            PropertyLibrary.RemovePropertiesFromFdsChart += OnRemovePropertiesFromFdsChart;
        }

        void HookPropertyLibraryEvents()
        {
            ManagePropertyLibraryEvents(false);
        }

        void UnhookPropertyLibraryEvents()
        {
            ManagePropertyLibraryEvents(true);
        }

        void HookFdsChartWrapperEvents()
        {
            ManageFdsChartWrapperEvents(false);
        }

        void UnhookFdsChartWrapperEvents()
        {
            ManageFdsChartWrapperEvents(true);
        }

        /// <summary>
        /// The outer Value creates the transformed property on first use. The inner Value is the
        /// menu view model for whichever chart is current.
        /// </summary>
        internal FdsChartMenuViewModel RightClickMenuViewModel
        {
            get { return _rightClickMenuViewModel.Value.Value; }
        }

        public void QuickPrint()
        {
            // Sends a non-interactive Print action to the chart with an empty object name. The
            // print type is passed as its integer value in string form.
            FdsChartWrapper.ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, "Print", ((Int32)PrintType.NONINTERACTIVE).ToString());
        }

        #region Private Members

        void OnRemovePropertiesFromFdsChart(Object sender, PropertiesAddOrRemovedEventArgs args)
        {
            FdsChartWrapper.RemovePropertiesFromChart(args.AddedOrRemovedAttrs);
        }

        void OnSetPropertiesToFdsChart(Object sender, PropertiesAddOrRemovedEventArgs args)
        {
            FdsChartWrapper.SetPropertiesToChart(args.AddedOrRemovedAttrs);
        }

        void ManageFdsChartWrapperEvents(Boolean unhookEvents)
        {
            // Read once so that every subscription in one call goes to the same wrapper instance.
            IChartWrapper wrapper = FdsChartWrapper;
            if (unhookEvents)
            {
                wrapper.RButtonDown -= OnRButtonDown;
                wrapper.SeriesDrop -= OnSeriesDrop;
                wrapper.ReferenceLineDrop -= OnReferenceLineDrop;
                wrapper.PickPoint -= OnPickPoint;
                wrapper.Trend -= OnTrend;
                wrapper.Pick -= OnPick;
                wrapper.KeyUp -= OnKeyUp;
                wrapper.AnnotationDrop -= OnAnnotationDrop;
                wrapper.AnnotationTextChanged -= OnAnnotationTextChanged;
                wrapper.TitleTextChanged -= OnTitleTextChanged;
                wrapper.AxisChanged -= OnAxisChanged;
                wrapper.CancelMode -= OnCancelMode;
                wrapper.ZoomUpdate -= OnZoomUpdate;
                wrapper.FormatterEvent -= OnFormatterEvent;
                return;
            }

            wrapper.RButtonDown += OnRButtonDown;
            wrapper.SeriesDrop += OnSeriesDrop;
            wrapper.ReferenceLineDrop += OnReferenceLineDrop;
            wrapper.PickPoint += OnPickPoint;
            wrapper.Trend += OnTrend;
            wrapper.Pick += OnPick;
            wrapper.KeyUp += OnKeyUp;
            wrapper.AnnotationDrop += OnAnnotationDrop;
            wrapper.AnnotationTextChanged += OnAnnotationTextChanged;
            wrapper.TitleTextChanged += OnTitleTextChanged;
            wrapper.AxisChanged += OnAxisChanged;
            wrapper.CancelMode += OnCancelMode;
            wrapper.ZoomUpdate += OnZoomUpdate;
            wrapper.FormatterEvent += OnFormatterEvent;
        }

        void OpenFdsRightClickMenu(String plotName, String seriesName)
        {
            // A fresh generator is filled on every right-click, so the menu reflects the plot and
            // series under the cursor at that moment.
            var menuGenerator = new MenuGenerator();

            RightClickMenuViewModel.AppendIntoGenerator(menuGenerator, plotName, seriesName);

            // The chart menu is created only once. After that its ID is cached and the same menu
            // is updated in place, so repeated right-clicks reuse one menu ID.
            if (_chartMenuID == null)
            {
                _chartMenuID = FdsChartWrapper.MenuManager.CreateMenu(menuGenerator);
            }
            else
            {
                FdsChartWrapper.MenuManager.UpdateMenu((Int32)_chartMenuID, menuGenerator);
            }
            // The cast is valid at this point because _chartMenuID was just assigned if it was
            // null.
            FdsChartWrapper.SetAppMenu((Int32)_chartMenuID);
        }

        /// <summary>
        /// Expects a preceding FormatterOpened, because the sync block it disposes is created
        /// there. OnFormatterEvent sets the status to CLOSED only after this returns, so the status
        /// is still OPENED while it runs.
        /// </summary>
        void FormatterClosed()
        {
            Services.GetServiceOrThrow<BindableInstancePropertiesService>().EnableUI();

            // dispose of the lock blocking proxy-to-engine syncronization
            _formatterOpenedSyncBlock.Dispose();

            //reenable FdsChartWrapper
            FdsChartWrapper.BlockRefreshes = false;

            // Clearing the field lets the next FormatterOpened pass its reentrance check.
            _formatterOpenedSyncBlock = null;

            // Cancel the session chanegs checkpoint is order to prevent orphan checkpoints from appearing later.
            FdsChartWrapper.EndGetCheckpoint(_checkpointResult);

            // A direct refresh shows the final chart state now that refreshes are unblocked.
            FdsChartWrapper.Refresh();
        }

        /// <summary>
        /// Disables the UI, blocks refreshes, takes a synchronization block and starts a
        /// checkpoint. If the check throws, none of these steps run, and OnFormatterEvent never
        /// sets the status to OPENED.
        /// </summary>
        void FormatterOpened()
        {
            // Prevent reentrance
            if (_formatterOpenedSyncBlock != null)
            {
                // A second open without a close in between would replace and leak the existing
                // sync block.
                throw new InvalidOperationException();
            }

            Services.GetServiceOrThrow<BindableInstancePropertiesService>().DisableUI();

            // Block any background updates---we want to prevent refreshing our chart copy while the
            // formatter is open, and maintain a proper checkpoint.
            FdsChartWrapper.BlockRefreshes = true;

            // -----------------------------------------
            // NOTE: We do not unhook chart events. This caused way too many problems.
            // -----------------------------------------

            _formatterOpenedSyncBlock = Services.GetServiceOrThrow<ICoordinator>().Synchronize();

            // Marks the start of the formatter session. FormatterApplied and FormatterClosed both
            // end this checkpoint.
            _checkpointResult = FdsChartWrapper.BeginGetCheckpoint();
        }

        /// <summary>
        /// Ends the session checkpoint to capture the formatter's edits as XML and applies them to
        /// the chart proxy. A second checkpoint wraps that apply; its result is parsed and applied
        /// as proxy changes. Refreshes are briefly unblocked for one redraw, then blocked again,
        /// and a new checkpoint starts so the next apply or close has one to end.
        /// </summary>
        void FormatterApplied()
        {
            FdsChartWrapper.EndGetCheckpoint(_checkpointResult);

            // The XML is copied out before _checkpointResult is replaced by the next
            // BeginGetCheckpoint.
            String xml = _checkpointResult.CheckpointXML;

            _checkpointResult = FdsChartWrapper.BeginGetCheckpoint();

            _currentChartProx.ApplyFdsChartChangeCheckpointXmlAsync(xml, true);

            FdsChartWrapper.EndGetCheckpoint(_checkpointResult);

            var parser = new ChartStateCheckpointParser(_checkpointResult.CheckpointXML);

            _currentChartProx.ApplyChangesFromCheckPointAsync(parser, true);

            FdsChartWrapper.BlockRefreshes = false;

            FdsChartWrapper.Refresh();

            // Refreshes are blocked again because the formatter is still open after an apply.
            FdsChartWrapper.BlockRefreshes = true;

            _checkpointResult = FdsChartWrapper.BeginGetCheckpoint();
        }

        /// <summary>
        /// Returns the text after the last colon of the first object under the cursor, or null. For
        /// example, "Plot1:Series2" gives "Series2", while "Plot1:", "Plot1" or an empty list each
        /// give null.
        /// </summary>
        public String GetSelectedObject()
        {
            // Get array of Objects below cursor
            String[] cursorObjects = FdsChartWrapper.ObjectAction<String[]>("", ActionFlags.ACTION_NO_FLAGS, "GetSelectedObjectList", "");

            String firstObj = cursorObjects.FirstOrDefault(string.Empty);
            String objectSelected = String.Empty;
            Int32 lastColon = firstObj.LastIndexOf(':');
            if (lastColon != -1)
            {
                // A colon in the final position would make Substring return empty, so that case is
                // mapped straight to empty and then to null.
                objectSelected = (lastColon < firstObj.Length - 1) ? firstObj.Substring(lastColon + 1) : String.Empty;
            }

            if (objectSelected == String.Empty)
            {
                return null;
            }

            return objectSelected;
        }


        /// <summary>
        /// Opens the right-click menu for the plot and series under the cursor.
        /// </summary>
        void OnRButtonDown(Object sender, RButtonDownEventArgs args)
        {
            // Passes the plot and series under the cursor, which decide the menu's contents.
            OpenFdsRightClickMenu(args.Plot, args.Series);
        }

        void OnSeriesDrop(Object sender, SeriesDropEventArgs args)
        {
            // This handler and most of the others below forward to the engine's current chart
            // proxy, which needs the _engineProx set by the engine constructor.
            _currentChartProx.HandleFdsChartEvent(args);
        }

        void OnReferenceLineDrop(Object sender, ReferenceLineDropEventArgs args)
        {
            _currentChartProx.HandleFdsChartEvent(args);
        }

        void OnPickPoint(Object sender, PickPointEventArgs args)
        {
            _currentChartProx.HandleFdsChartEvent(args);
        }

        void OnTrend(Object sender, TrendEventArgs args)
        {
            _currentChartProx.HandleFdsChartEvent(args);
        }

        void OnAxisChanged(Object sender, AxisChangedEventArgs args)
        {
            _currentChartProx.HandleFdsChartEvent(args);
        }

        void OnPick(Object sender, PickEventArgs args)
        {
            _currentChartProx.HandleFdsChartEvent(args);
        }

        void OnKeyUp(Object sender, KeyUpEventArgs args)
        {
            // KeyPressed starts with an empty handler, so raising it never finds a null delegate.
            KeyPressed(this, args);
        }

        void OnAnnotationDrop(Object sender, AnnotationDropEventArgs args)
        {
            _currentChartProx.HandleFdsChartEvent(args);
        }

        void OnAnnotationTextChanged(Object sender, AnnotationTextChangedEventArgs args)
        {
            _currentChartProx.HandleFdsChartEvent(args);
        }
        
        void OnTitleTextChanged(Object sender, TitleTextChangedEventArgs args)
        {
            _currentChartProx.HandleFdsChartEvent(args);
        }

        void OnCancelMode(Object sender, CancelModeEventArgs args)
        {
            _currentChartProx.HandleFdsChartCancelMode(args);
        }

        void OnZoomUpdate(Object sender, EventArgs args)
        {
            _currentChartProx.HandleFdsChartZoomUpdate();
        }

        void OnFormatterEvent(Object sender, FormatterEventArgs args)
        {
            // The status changes only after each handler returns. Applied leaves the status at
            // OPENED.
            switch (args.FormatAction)
            {
                case FormatterEventArgs.FormatterAction.Closed:
                    FormatterClosed();
                    _formatterStatus = FormatterStatus.CLOSED;
                    break;
                case FormatterEventArgs.FormatterAction.Opened:
                    // Usage is logged before FormatterOpened, so it is recorded even when the
                    // reentrance check throws.
                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "Formatter", () => new { OpenFormatter = true });
                    FormatterOpened();
                    _formatterStatus = FormatterStatus.OPENED;
                    break;
                case FormatterEventArgs.FormatterAction.Applied:
                    FormatterApplied();
                    break;
                default:
                    // Any action other than Closed, Opened or Applied is rejected.
                    throw new ArgumentException("Invalid Formatter Event", "e");
            }
        }

        public void SetOnAxisCrosshairLabelsOn(String plotName, String seriesNameForLabelText, Boolean labelsOn)
        {
            // Times the whole operation, including validation, under this class's timing token.
            using (_timer.CreateSnapshotScopeGuard("Setting OnAxis Crosshair Label", FdsChartViewModelTimingToken))
            {
                //validation on args
                if (String.IsNullOrEmpty(plotName))
                {
                    throw new ArgumentException("Called SetOnAxisCrosshairLabelsOn with an empty or null string for the plotName");
                }

                // A series name is needed only when turning labels on. Turning them off accepts a
                // null or empty name.
                if (labelsOn && String.IsNullOrEmpty(seriesNameForLabelText))
                {
                    throw new ArgumentException("Called SetOnAxisCrosshairLabelsOn with an empty or null string for the seriesNameForLabelText");
                }

                //collect the info
                ICollection<String> yAxesInUse, xAxesInUse;
                // Collects the distinct axes that the plot's series actually use, and then keeps
                // only those whose label attribute is true.
                CheckAxesInUse(plotName, out yAxesInUse, out xAxesInUse);

                IEnumerable<String> yAxesWithLabelOn = CheckAxesWithLabelAttributeTrue(plotName, yAxesInUse);
                IEnumerable<String> xAxesWithLabelOn = CheckAxesWithLabelAttributeTrue(plotName, xAxesInUse);

                IEnumerable<KeyValuePair<String, String>> attrs = OnAxisCrosshairsAttributesHelper
                    .GetOnAxisCrosshairLabelAttributes(seriesNameForLabelText, labelsOn, yAxesWithLabelOn, xAxesWithLabelOn);

                //apply the attrs
                FdsChartWrapper.SetAttributes(plotName, SetFlags.NoRedraw, attrs);
            }
        }

        /// <summary>
        /// Both sets stay empty if the plot reports no Children list. Hash sets remove duplicates,
        /// so two series on "Y1" yield just {"Y1"}.
        /// </summary>
        void CheckAxesInUse(String plotName, out ICollection<String> yAxesInUse, out ICollection<String> xAxesInUse)
        {
            List<String> childSeriesList = FdsChartWrapper.GetAttribute<List<String>>(plotName, GetFlags.GET_NO_FLAGS, "Children");
            yAxesInUse = new HashSet<String>();
            xAxesInUse = new HashSet<String>();

            if (childSeriesList != null)
            {
                foreach (String seriesName in childSeriesList)
                {
                    //YAxis
                    String yAxis = FdsChartWrapper.GetAttribute<String>(seriesName, GetFlags.GET_NO_FLAGS, "OnYAxis");
                    // A series with no axis attribute adds nothing to the set.
                    if (!String.IsNullOrEmpty(yAxis))
                    {
                        yAxesInUse.Add(yAxis);
                    }

                    //XAxis
                    String xAxis = FdsChartWrapper.GetAttribute<String>(seriesName, GetFlags.GET_NO_FLAGS, "OnXAxis");
                    if (!String.IsNullOrEmpty(xAxis))
                    {
                        xAxesInUse.Add(xAxis);
                    }
                }
            }
        }

        /// <summary>
        /// Despite the loop variable's name, this is also called with the x axes. For an axis "Y1"
        /// it reads the plot's "Y1Label" Boolean.
        /// </summary>
        private IEnumerable<string> CheckAxesWithLabelAttributeTrue(string plotName, IEnumerable<string> axesToCheck)
        {
            var axesWithLabelOn = new HashSet<string>();

            foreach (String yAxis in axesToCheck)
            {
                // is the yLabel attribute set to true?
                if (FdsChartWrapper.GetAttribute<Boolean>(plotName, GetFlags.GET_NO_FLAGS, (yAxis + "Label")))
                {
                    axesWithLabelOn.Add(yAxis);
                }
            }
            return axesWithLabelOn;
        }

        public void ApplyPrimaryYAxisPosition(YAxisPosition axisPosition)
        {
            // Converts the application's y-axis position to the chart's own position value, then
            // stores it as an integer under the empty object name.
            var fdsAxisPosition = (int)axisPosition.ToFdsChartPosition();
            FdsChartWrapper.SetAttribute(String.Empty, SetFlags.SET_NO_FLAGS, FdsChartConstants.YAxisPosition, fdsAxisPosition);
        }

        #endregion

        /// <summary>
        /// Repeated calls return early. Unhooking also covers wrapper events that the
        /// property-library constructor never hooked.
        /// </summary>
        protected override void Dispose(Boolean isDisposing)
        {
            if (IsDisposed)
            {
                return;
            }

            if (isDisposing)
            {
                UnhookPropertyLibraryEvents();
                UnhookFdsChartWrapperEvents();

                // These remove exactly the delegates that AddOperationCallbacks registered.
                IOperationManager opMgr = Services.GetService<IOperationManager>();

                opMgr.RemoveBehaviorDoneCallback(OperationBehavior.RequiresRedraw, OnRequiresRefreshEnd);
                opMgr.RemoveBehaviorCallbacks(OperationBehavior.StateVolatile, OnStateVolatileBegin, OnStateVolatileEnd);
            }

            base.Dispose(isDisposing);
            // The flag is set after the base dispose, so a second call returns at the guard.
            IsDisposed = true;
        }

        Boolean IsDisposed { get; set; }

        FdsChartPropertyLibraryProxy PropertyLibrary { get; set; }

        #region Private Fields
        //if formatter if open, we block all refreshes though the 
        //FdsChartWrapper.BlockRefreshes property. If that changes, 
        //here's a spot we will have to update. 
        FormatterStatus _formatterStatus = FormatterStatus.CLOSED;

        /// <summary>
        /// Null until the first right-click creates the menu. It then holds that menu's ID for
        /// later updates.
        /// </summary>
        Int32? _chartMenuID;

        static readonly String FdsChartViewModelTimingToken = "FdsChartViewModel";
        // defers to our EngineProxy.. 
        ChartProxy _currentChartProx { get { return _engineProx.CurrentChartProxy; } }

        /// <summary>
        /// True only between OnStateVolatileBegin and OnStateVolatileEnd.
        /// </summary>
        Boolean _isInStateVolatileOperation;

        readonly EngineProxy _engineProx;

        readonly IStartupTimer _timer;

        readonly Lazy<TransformedProperty<ChartProxy, FdsChartMenuViewModel>> _rightClickMenuViewModel;

        #endregion

        /// <summary>
        /// Non-null only while the formatter is open. FormatterOpened uses it as its reentrance
        /// check, and FormatterClosed disposes it and sets it to null.
        /// </summary>
        IDisposable _formatterOpenedSyncBlock;

        // Only used at formatter open/close, does not need to be a member variable
        // It is a member variable so we can release this session change checkpoint
        // if the formatter is closed abruptly.
        ICheckpointResult _checkpointResult;

        #region Public Events
        /// <summary>
        /// Raised from the wrapper's KeyUp, with this view model as the sender.
        /// </summary>
        public event EventHandler<KeyUpEventArgs> KeyPressed = (a, b) => { };
        #endregion
    }
}
