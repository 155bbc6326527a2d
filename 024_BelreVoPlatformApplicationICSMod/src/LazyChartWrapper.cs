/*
 * Wraps a chart so that commands which change it are queued and run in order on the UI thread,
 * while queries and image exports run synchronously after the queue is emptied. Each command
 * passes through RunIfUI, which always enqueues the command and then drains the whole queue at
 * once when the caller has UI access. Off the UI thread, commands wait for the next drain. A drain
 * happens on each forwarded chart event, in RunSynchronously, at a checkpoint, and in
 * AdjustDataPoints and RenderToBitmap. RunSynchronously marshals work onto the coordinator's UI
 * scheduler and falls back to the calling thread when that work hasn't started within
 * TaskTimeoutTime. BeginGetCheckpoint keeps the queue's monitor held until EndGetCheckpoint, so
 * the two calls must be paired on the same thread.
 */
namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.ComponentModel.Composition;
    using System.Diagnostics;
    using System.Diagnostics.Contracts;
    using System.IO;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Threading;
    using System.Windows;

    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.WelleDor;
    using BelreVo.Platform.WelleDor.Interop;

    /// <summary>
    /// A <see cref="IChartWrapper"/> that queues up commands and runs them lazily.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(IChartWrapper))]
    public sealed class LazyChartWrapper : IChartWrapper
    {
        /// <summary>
        /// Pending chart commands in FIFO order. The queue object is also the monitor that
        /// EnqueueTask and the checkpoint methods lock, which is how an open checkpoint holds back
        /// enqueues from other threads.
        /// </summary>
        private readonly ConcurrentQueue<Action> _tasksToRun = new ConcurrentQueue<Action>();
        /// <summary>
        /// Inner chart that does the real work. It is built and owned here, its events are
        /// re-raised by this class, and Dispose disposes it.
        /// </summary>
        private readonly ChartWrapper _chart;
        /// <summary>
        /// Decides whether the current thread has UI access and supplies the UIScheduler that
        /// RunSynchronously posts work to.
        /// </summary>
        private readonly ICoordinator _coordinator;
        /// <summary>
        /// Source of the snapshot scope guards that time each drain, synchronous run and draw-style
        /// lookup.
        /// </summary>
        private readonly IStartupTimer _timer;
        /// <summary>
        /// Records sync points and off-UI synchronous runs, but only when
        /// EnvironmentFlag.AreDeveloperToolsEnabled is set.
        /// </summary>
        private readonly FdsChartDebuggerService _alvatecChartDebuggerService;

        /// <summary>
        /// Section label passed to every snapshot scope guard here, so all timings from this
        /// wrapper group together.
        /// </summary>
        private const string TimerSectionToken = "Lazy Chart Wrapper Section";

        /// <summary>
        /// The default time, in milliseconds, after which tasks that have not started are timed out.
        /// </summary>
        public static double DefaultTaskTimeoutTime = 250;

        /// <summary>
        /// Static initializers run in textual order, so this copies DefaultTaskTimeoutTime (250)
        /// once at type initialization. Changing DefaultTaskTimeoutTime later does not change the
        /// timeout in use; only the TaskTimeoutTime setter does.
        /// </summary>
        private static double _taskTimeoutTime = DefaultTaskTimeoutTime;

        /// <summary>
        /// Gets or sets the timeout time for tasks waiting to start, in milliseconds.
        /// </summary>
        public static double TaskTimeoutTime
        {
            get { return _taskTimeoutTime; }
            set
            {
                // Negative timeouts are ruled out. Zero means RunSynchronously waits no time at
                // all before deciding whether to fall back to the calling thread.
                Contract.Requires(value >= 0);
                // The timeout is shared by every instance, and the exchange swaps the whole double
                // in one atomic step.
                Interlocked.Exchange(ref _taskTimeoutTime, value);
            }
        }

        private bool _isDisposed;

        public FdsChartDebuggerService DebuggerService
        {
            get { return _alvatecChartDebuggerService; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LazyChartWrapper"/> class.
        /// </summary>
        /// <param name="chart">The underlying chart to wrap.</param>
        /// <param name="coord">The thread coordinator used for lazily initializing the chart.</param>
        [ImportingConstructor]
        public LazyChartWrapper(WelleDorUnicode chart, ICoordinator coord, IStartupTimer timer)
        {
            // The timer argument is not checked here. The two-argument constructor passes
            // StartupTimer.None instead of null, and RunAllTasks and RunSynchronously call into
            // the timer unconditionally.
            if (chart == null)
            {
                throw new ArgumentNullException("chart");
            }

            if (coord == null)
            {
                throw new ArgumentNullException("coord");
            }

            // The raw chart is wrapped in a ChartWrapper that shares the same timer. All later
            // calls and event subscriptions go to that wrapper, never to the raw chart.
            _chart = new ChartWrapper(chart, timer);
            _coordinator = coord;
            _timer = timer;
            _alvatecChartDebuggerService = new FdsChartDebuggerService();
            // Subscribes last, after every field is assigned, because the handlers use _timer and
            // _tasksToRun as soon as an event fires.
            ConnectEvents();
        }

        public LazyChartWrapper(WelleDorUnicode chart, ICoordinator coord)
            : this(chart, coord, StartupTimer.None)
        {
        }

        /// <summary>
        /// Hooks each of the inner chart's twenty events to a handler below. Each handler drains
        /// the queue first, so subscribers see the chart with all earlier commands applied. It then
        /// re-raises the event with this wrapper as sender instead of the inner chart.
        /// </summary>
        private void ConnectEvents()
        {
            _chart.SeriesDrop += OnSeriesDrop;
            _chart.ReferenceLinePick += OnReferenceLinePick;
            _chart.ReferenceLineDrop += OnReferenceLineDrop;
            _chart.AnnotationDrop += OnAnnotationDrop;
            _chart.AnnotationTextChanged += OnAnnotationTextChanged;
            _chart.TitleTextChanged += OnTitleTextChanged;
            _chart.PickPoint += OnPickPoint;
            _chart.FormatterEvent += OnFormatterEvent;
            _chart.Trend += OnTrend;
            _chart.AxisChanged += OnAxisChanged;
            _chart.Pick += OnPick;
            _chart.CancelMode += OnCancelMode;
            _chart.ActionEvent += OnActionEvent;
            _chart.ZoomUpdate += OnZoomUpdate;
            _chart.SliderDrop += OnSliderDrop;
            _chart.KeyUp += OnKeyUp;
            _chart.RButtonDown += OnRButtonDown;
            _chart.UserMenu += OnUserMenu;
            _chart.SliderPick += OnSliderPick;
            _chart.ZoomStart += OnZoomStart;
        }

        /// <summary>
        /// Shows the pattern every handler below follows: run queued commands, then forward.
        /// Copying the event to a local before the null check means a subscriber leaving on another
        /// thread can't null it between the check and the call.
        /// </summary>
        private void OnZoomStart(object sender, EventArgs e)
        {
            RunAllTasks();
            var handler = ZoomStart;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnSliderPick(object sender, SliderPickEventArgs e)
        {
            RunAllTasks();
            var handler = SliderPick;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnSeriesDrop(object sender, SeriesDropEventArgs e)
        {
            RunAllTasks();
            var handler = SeriesDrop;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnUserMenu(object sender, UserMenuEventArgs e)
        {
            RunAllTasks();
            var handler = UserMenu;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnReferenceLinePick(object sender, EventArgs e)
        {
            RunAllTasks();
            var handler = ReferenceLinePick;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnReferenceLineDrop(object sender, ReferenceLineDropEventArgs e)
        {
            RunAllTasks();
            var handler = ReferenceLineDrop;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnAnnotationDrop(object sender, AnnotationDropEventArgs e)
        {
            RunAllTasks();
            var handler = AnnotationDrop;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnAnnotationTextChanged(object sender, AnnotationTextChangedEventArgs e)
        {
            RunAllTasks();
            var handler = AnnotationTextChanged;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnTitleTextChanged(object sender, TitleTextChangedEventArgs e)
        {
            RunAllTasks();
            var handler = TitleTextChanged;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnPickPoint(object sender, PickPointEventArgs e)
        {
            RunAllTasks();
            var handler = PickPoint;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnFormatterEvent(object sender, FormatterEventArgs e)
        {
            RunAllTasks();
            var handler = FormatterEvent;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnTrend(object sender, TrendEventArgs e)
        {
            RunAllTasks();
            var handler = Trend;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnAxisChanged(object sender, AxisChangedEventArgs e)
        {
            RunAllTasks();
            var handler = AxisChanged;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnPick(object sender, PickEventArgs e)
        {
            RunAllTasks();
            var handler = Pick;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnCancelMode(object sender, CancelModeEventArgs e)
        {
            RunAllTasks();
            var handler = CancelMode;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnActionEvent(object sender, EventArgs e)
        {
            RunAllTasks();
            var handler = ActionEvent;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnZoomUpdate(object sender, EventArgs e)
        {
            RunAllTasks();
            var handler = ZoomUpdate;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnSliderDrop(object sender, SliderDropEventArgs e)
        {
            RunAllTasks();
            var handler = SliderDrop;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnKeyUp(object sender, KeyUpEventArgs e)
        {
            RunAllTasks();
            var handler = KeyUp;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        private void OnRButtonDown(object sender, RButtonDownEventArgs e)
        {
            RunAllTasks();
            var handler = RButtonDown;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        /// <summary>
        /// The lock is not there to protect the ConcurrentQueue itself. It makes a thread that is
        /// adding a command wait while BeginGetCheckpoint holds the same monitor. Monitor is
        /// reentrant, so the thread holding the checkpoint can still enqueue.
        /// </summary>
        private void EnqueueTask(Action task)
        {
            lock (_tasksToRun)
            {
                _tasksToRun.Enqueue(task);
            }
        }
        /// <summary>
        /// Takes the queue's monitor without a matching release. ExitWriteLock must later run on
        /// the same thread, or Monitor.Exit throws SynchronizationLockException.
        /// </summary>
        private void EnterWriteLock()
        {
            Monitor.Enter(_tasksToRun);
        }
        private void ExitWriteLock()
        {
            Monitor.Exit(_tasksToRun);
        }

        /// <summary>
        /// Runs commands on whichever thread calls it, without taking the queue's lock. It keeps
        /// dequeuing until the queue reports empty, so commands added during the drain also run. If
        /// a command throws, it has already been removed, the exception leaves this method, and the
        /// rest stay queued for the next drain.
        /// </summary>
        private void RunAllTasks()
        {
            using (_timer.CreateSnapshotScopeGuard("Running all tasks", TimerSectionToken))
            {
                Action nextTask;
                while (_tasksToRun.TryDequeue(out nextTask))
                {
                    nextTask();
                }
            }
        }

        /// <summary>
        /// Adapts an action to the Func&lt;T&gt; overload by returning a throwaway 0, so void
        /// operations take the same UI-marshalling and timeout path as queries.
        /// </summary>
        private void RunSynchronously(Action a)
        {
            RunSynchronously(() =>
            {
                a();
                return 0;
            });
        }

        /// <summary>
        /// Logs only when developer tools are enabled and the caller is off the UI thread, which is
        /// exactly when a call may block on the UI scheduler. The text is the name, a space and the
        /// info. With string.Empty it ends in a trailing space, for example "GetSliderInfo ".
        /// </summary>
        private void DebugLogSyncPoint(string functionName, string additionalInfo)
        {
            if (!EnvironmentFlag.AreDeveloperToolsEnabled)
            {
                return;
            }

            if (!_coordinator.CheckUIAccess())
            {
                _alvatecChartDebuggerService.LogCall(new ChartCall(functionName + " " + additionalInfo, true));
            }
        }
        /// <summary>
        /// Returns f's result after draining the queue, so a query sees every command queued before
        /// it. The calling thread blocks until the result is available.
        /// </summary>
        private T RunSynchronously<T>(Func<T> f)
        {
            using (_timer.CreateSnapshotScopeGuard("Runing tasks synchronously", TimerSectionToken))
            {
                // Draining inside the wrapper means the drain runs on whatever thread finally
                // executes the work, either the UI thread or the fallback calling thread.
                Func<T> wrapped = () =>
                    {
                        RunAllTasks();
                        return f();
                    };

                // On the UI thread no marshalling is needed, so the drain and query run inline.
                if (_coordinator.CheckUIAccess())
                {
                    return wrapped();
                }

                if (EnvironmentFlag.AreDeveloperToolsEnabled)
                {
                    // Records how many commands are waiting at the moment a model-thread caller
                    // has to wait for the UI thread.
                    _alvatecChartDebuggerService.LogCall(new ChartCall(
                                string.Format("Run Synchronously from model thread with {0} in queue", _tasksToRun.Count), true));
                }

                using (CancellationTokenSource cancelSource = new CancellationTokenSource())
                {
                    // The token only stops the task if it has not begun running. Cancelling a task
                    // that is already running does not interrupt it.
                    var t = new Task<T>(wrapped, cancelSource.Token);
                    t.CrashOnException();
                    // The task is queued to the UI thread through the coordinator's scheduler
                    // rather than the default thread pool.
                    t.Start(_coordinator.UIScheduler);

                    // Wait up to a certain amount of time to see if our task gets processed on the UI thread.
                    if (!t.Wait(TimeSpan.FromMilliseconds(TaskTimeoutTime)))
                    {
                        // Cancelling first keeps a task that has not started from running on the
                        // UI thread later, on top of the fallback run below.
                        cancelSource.Cancel();

                        // If the task was cancelled, that means the model thread could be busy.
                        // Switch to running the task on the model thread.
                        TaskStatus taskStatus = t.Status;
                        switch (taskStatus)
                        {
                            // Canceled or WaitingToRun means the UI thread never picked the work
                            // up. The wrapper runs directly on the calling thread instead, and the
                            // UI task's result is discarded.
                            case TaskStatus.Canceled:
                            case TaskStatus.WaitingToRun:
                                {
                                    return wrapped();
                                }

                            // Here the task is running or has already finished, so it can't be
                            // abandoned. A task that finished just after the timeout makes the
                            // wait below return at once.
                            default:
                                {
                                    // make sure we catch AggregateExceptions thrown by the task
                                    try
                                    {
                                        // Waits with no limit for a task that is already running
                                        // on the UI thread.
                                        t.Wait();
                                    }
                                    catch (AggregateException)
                                    {
                                        // If the UI-side run failed or was cancelled, the drain
                                        // and query are tried again on the calling thread, and the
                                        // exception is dropped.
                                        return wrapped();
                                    }
                                    
                                    // otherwise, we just need to wait until the task finishes.
                                    break;
                                }
                        }
                    }

                    // Reached when the task finished within the timeout, or when the untimed wait
                    // above completed without an exception.
                    return t.Result;
                }
            }
        }

        /// <summary>
        /// Enqueueing happens even on the UI thread, so a command never jumps ahead of ones queued
        /// earlier by other threads. The return value (true when drained now) is ignored by every
        /// caller in this class.
        /// </summary>
        private bool RunIfUI(Action task)
        {
            EnqueueTask(task);
            if (_coordinator.CheckUIAccess())
            {
                RunAllTasks();
                return true;
            }

            return false;
        }

        #region Events

        /// <inheritdoc />
        public event EventHandler<SeriesDropEventArgs> SeriesDrop;

        /// <inheritdoc />
        public event EventHandler ReferenceLinePick;

        /// <inheritdoc />
        public event EventHandler<ReferenceLineDropEventArgs> ReferenceLineDrop;

        /// <inheritdoc />
        public event EventHandler<AnnotationDropEventArgs> AnnotationDrop;

        /// <inheritdoc />
        public event EventHandler<AnnotationTextChangedEventArgs> AnnotationTextChanged;

        /// <inheritdoc />
        public event EventHandler<TitleTextChangedEventArgs> TitleTextChanged;

        /// <inheritdoc />
        public event EventHandler<PickPointEventArgs> PickPoint;

        /// <inheritdoc />
        public event EventHandler<FormatterEventArgs> FormatterEvent;

        /// <inheritdoc />
        public event EventHandler<TrendEventArgs> Trend;

        /// <inheritdoc />
        public event EventHandler<AxisChangedEventArgs> AxisChanged;

        /// <inheritdoc />
        public event EventHandler ZoomStart;

        /// <inheritdoc />
        public bool BlockRefreshes
        {
            // Reads and writes pass straight to the inner chart without queuing, so a change takes
            // effect at once, ahead of any commands still waiting in the queue.
            get { return _chart.BlockRefreshes; }

            set { _chart.BlockRefreshes = value; }
        }

        public event EventHandler<PickEventArgs> Pick;

        /// <inheritdoc />
        public event EventHandler<CancelModeEventArgs> CancelMode;

        /// <inheritdoc />
        public event EventHandler ActionEvent;

        /// <inheritdoc />
        public event EventHandler ZoomUpdate;

        /// <inheritdoc />
        public event EventHandler<SliderDropEventArgs> SliderDrop;

        /// <inheritdoc/>
        public event EventHandler<SliderPickEventArgs> SliderPick;

        /// <inheritdoc />
        public event EventHandler<KeyUpEventArgs> KeyUp;

        /// <inheritdoc />
        public event EventHandler<RButtonDownEventArgs> RButtonDown;

        /// <inheritdoc/>
        public event EventHandler<UserMenuEventArgs> UserMenu;
        
        #endregion

        /// <inheritdoc />
        public WelleDorUnicode GetUnderlyingChartObject()
        {
            // Passes straight through, without draining or marshalling, so the raw object may not
            // yet reflect queued commands.
            return _chart.GetUnderlyingChartObject();
        }

        /// <inheritdoc />
        public ALVATECChartMenuManager MenuManager
        {
            get
            {
                return _chart.MenuManager;
            }
        }

        #region IChart implementation

        /// <inheritdoc />
        public void ClearAll()
        {
            // Like every command below, this may only be queued when called off the UI thread. It
            // takes effect at the next drain.
            RunIfUI(() => { _chart.ClearAll(); });
        }

        /// <inheritdoc />
        public void Refresh()
        {
            RunIfUI(() => { _chart.Refresh(); });
        }

        /// <inheritdoc />
        public void ForceSynchronousRefresh()
        {
            RunIfUI(() => { _chart.ForceSynchronousRefresh(); });
        }

        /// <inheritdoc />
        public void AddObject<T>(string objectName, BelreVo.Interop.WelleDorUnicode.ObjectType objectType, BelreVo.Interop.WelleDorUnicode.AddFlags flags, string objectLabel, IEnumerable<T> data)
        {
            // ToArray snapshots the sequence at call time, so the deferred command sees the items
            // as they were then. A lazy query is not evaluated later, and later changes to the
            // caller's collection do not affect it. Null stays null.
            data = data == null ? null : data.ToArray();
            RunIfUI(() => { _chart.AddObject(objectName, objectType, flags, objectLabel, data); });
        }

        /// <inheritdoc />
        public void AddObject(string objectName, BelreVo.Interop.WelleDorUnicode.ObjectType objectType, BelreVo.Interop.WelleDorUnicode.AddFlags flags, string objectLabel)
        {
            RunIfUI(() => { _chart.AddObject(objectName, objectType, flags, objectLabel); });
        }

        /// <inheritdoc />
        public void DeleteObject(string objectName, BelreVo.Interop.WelleDorUnicode.DeleteFlags flags)
        {
            RunIfUI(() => { _chart.DeleteObject(objectName, flags); });
        }
        
        /// <inheritdoc />
        public void ClearObject(string objectName, BelreVo.Interop.WelleDorUnicode.ClearFlags flags)
        {
            RunIfUI(() => { _chart.ClearObject(objectName, flags); });
        }

        /// <inheritdoc />
        public void SetChild(string parentName, string childName, BelreVo.Interop.WelleDorUnicode.ChildFlags flags)
        {
            RunIfUI(() => { _chart.SetChild(parentName, childName, flags); });
        }

        /// <inheritdoc />
        public void SetChildren(string parentName, IEnumerable<string> childrenNames, BelreVo.Interop.WelleDorUnicode.ChildFlags flags)
        {
            // Snapshotted for the same reason as in AddObject: the delegate may run long after
            // this method returns.
            childrenNames = childrenNames == null ? null : childrenNames.ToArray();
            RunIfUI(() => { _chart.SetChildren(parentName, childrenNames, flags); });
        }

        public void GetAndSetChildren(string parentName, IEnumerable<string> childrenNamesFromDrawStyle, IEnumerable<string> unknownChartObjects)
        {
            // Both sequences are materialized before queuing, so the deferred call doesn't
            // enumerate caller-owned collections later.
            childrenNamesFromDrawStyle = childrenNamesFromDrawStyle == null ? null : childrenNamesFromDrawStyle.ToArray();
            unknownChartObjects = unknownChartObjects == null ? null : unknownChartObjects.ToArray();

            RunIfUI(() => { _chart.GetAndSetChildren(parentName, childrenNamesFromDrawStyle,unknownChartObjects); });
        }


        /// <inheritdoc />
        public void UnsetChild(string parentName, string childName, BelreVo.Interop.WelleDorUnicode.ChildFlags flags)
        {
            RunIfUI(() => { _chart.UnsetChild(parentName, childName, flags); });
        }

        /// <inheritdoc />
        public void UnsetChildren(string parentName, IEnumerable<string> childrenNames, BelreVo.Interop.WelleDorUnicode.ChildFlags flags)
        {
            childrenNames = childrenNames == null ? null : childrenNames.ToArray();
            RunIfUI(() => { _chart.UnsetChildren(parentName, childrenNames, flags); });
        }

        /// <inheritdoc />
        public void SetAttribute<T>(string objectName, BelreVo.Interop.WelleDorUnicode.SetFlags flags, string attributeName, T attributeValue)
        {
            // attributeValue is captured as given. Unlike the sequence parameters, it is not
            // copied before queuing.
            RunIfUI(() =>
            {
                _chart.SetAttribute(objectName, flags, attributeName, attributeValue);
            });
        }

        /// <inheritdoc />
        public void SetAttributes(string objectName, BelreVo.Interop.WelleDorUnicode.SetFlags flags, IEnumerable<string> attributeNameValues)
        {
            // The string overload and the key-value overload both freeze their input with ToArray
            // before the command is deferred.
            attributeNameValues = attributeNameValues == null ? null : attributeNameValues.ToArray();
            RunIfUI(() => { _chart.SetAttributes(objectName, flags, attributeNameValues); });
        }

        /// <inheritdoc />
        public void SetAttributes(string objectName, BelreVo.Interop.WelleDorUnicode.SetFlags flags, IEnumerable<KeyValuePair<string, string>> attributeNameValues)
        {
            attributeNameValues = attributeNameValues == null ? null : attributeNameValues.ToArray();
            RunIfUI(() =>
            {
                _chart.SetAttributes(objectName, flags, attributeNameValues);
            });
        }

        /// <inheritdoc />
        public void ResetAttribute(string objectName, string attributeName)
        {
            RunIfUI(() => { _chart.ResetAttribute(objectName, attributeName); });
        }

        /// <inheritdoc />
        public void ResetAttributes(string objectName, IEnumerable<string> attributeNames)
        {
            attributeNames = attributeNames == null ? null : attributeNames.ToArray();
            RunIfUI(() => { _chart.ResetAttributes(objectName, attributeNames); });
        }

        /// <inheritdoc />
        public void ObjectAction(string objectName, BelreVo.Interop.WelleDorUnicode.ActionFlags flags, string objectAction, object arg)
        {
            RunIfUI(() => { _chart.ObjectAction(objectName, flags, objectAction, arg); });
        }

        /// <inheritdoc />
        public void SetBatchAttributes(IEnumerable<ChartAttribute> attrs)
        {
            // Batch attributes are frozen before queuing, so the batch applied is the one passed
            // in.
            attrs = attrs == null ? null : attrs.ToArray();
            RunIfUI(() => { _chart.SetBatchAttributes(attrs); });
        }

        /// <inheritdoc />
        public void SetColorThresholdAttributes(string seriesID, string threshold)
        {
            RunIfUI(() => { _chart.SetColorThresholdAttributes(seriesID, threshold); });
        }

        /// <inheritdoc />
        public void SetLabelAt(string objName, LabelLocation location, LabelPosition position, string labelText)
        {
            RunIfUI(() => { _chart.SetLabelAt(objName, location, position, labelText); });
        }

        /// <inheritdoc />
        public void SetLabelLocationVisible(string objName, LabelLocation location, bool visible)
        {
            RunIfUI(() => { _chart.SetLabelLocationVisible(objName, location, visible); });
        }

        /// <inheritdoc />
        public void SetPropertiesToChart(IEnumerable<ChartAttribute> propsToSet)
        {
            // Properties to set are snapshotted so the deferred call applies exactly this set.
            propsToSet = propsToSet == null ? null : propsToSet.ToArray();
            RunIfUI(() => { _chart.SetPropertiesToChart(propsToSet); });
        }

        /// <inheritdoc />
        public void RemovePropertiesFromChart(IEnumerable<ChartAttribute> propsToRemove)
        {
            propsToRemove = propsToRemove == null ? null : propsToRemove.ToArray();
            RunIfUI(() => { _chart.RemovePropertiesFromChart(propsToRemove); });
        }

        /// <inheritdoc />
        public ICheckpointResult BeginGetCheckpoint()
        {
            // Must be called on the UI thread, because the monitor taken next is released by
            // EndGetCheckpoint and Monitor requires the same thread.
            _coordinator.VerifyUIAccess();
            // From here on, other threads block in EnqueueTask until EndGetCheckpoint, so no new
            // commands arrive between the drain and the end of the checkpoint.
            EnterWriteLock();
            try
            {
                // Drains first, so the checkpoint reflects every command queued before it.
                RunAllTasks();
                // On success the monitor stays held on purpose. The caller must follow with
                // EndGetCheckpoint on this thread.
                return _chart.BeginGetCheckpoint();
            }
            catch
            {
                // On failure the lock is released before rethrowing, so a failed begin does not
                // leave enqueuing threads blocked forever.
                ExitWriteLock();
                throw;
            }
        }

        /// <inheritdoc />
        public void EndGetCheckpoint(ICheckpointResult checkpointResult)
        {
            _coordinator.VerifyUIAccess();
            try
            {
                // The finally releases the monitor even if ending the checkpoint throws.
                _chart.EndGetCheckpoint(checkpointResult);
            }
            finally
            {
                ExitWriteLock();
            }
            // Runs commands that threads blocked during the checkpoint added once the monitor was
            // released. It is skipped if EndGetCheckpoint threw.
            RunAllTasks();
        }

        /// <inheritdoc />
        public void SetAppMenu(int menuID)
        {
            RunIfUI(() => { _chart.SetAppMenu(menuID); });
        }

        /// <inheritdoc/>
        public void SetAppMenu(string xml)
        {
            RunIfUI(() => { _chart.SetAppMenu(xml); });
        }

        /// <inheritdoc />
        public void SetSliderInfo(IEnumerable<KeyValuePair<string, double>> sliderInfo)
        {
            // Slider entries are copied so the queued call sees them as given.
            sliderInfo = sliderInfo == null ? null : sliderInfo.ToArray();
            RunIfUI(() => { _chart.SetSliderInfo(sliderInfo); });
        }

        /// <inheritdoc />
        public void MoveSlider(string sliderName, double position)
        {
            RunIfUI(() => { _chart.MoveSlider(sliderName, position); });
        }

        /// <inheritdoc />
        public void SetQuickLabel(string seriesName, SeriesEndOfLineLabelsMode type)
        {
            RunIfUI(() => { _chart.SetQuickLabel(seriesName, type); });
        }

        /// <inheritdoc />
        public T GetAttribute<T>(string objectName, BelreVo.Interop.WelleDorUnicode.GetFlags flags, string attributeName)
        {
            // Queries are logged as sync points before blocking, because a model-thread caller
            // waits here for the UI thread.
            DebugLogSyncPoint("GetAttribute", string.Format("Object: {0} \t Attribute: {1}", objectName, attributeName));

            // Result comes from RunSynchronously, so pending commands such as a queued
            // SetAttribute on the same object are applied before the value is read.
            return RunSynchronously(() => _chart.GetAttribute<T>(objectName, flags, attributeName));
        }

        /// <inheritdoc />
        public T ObjectAction<T>(string objectName, BelreVo.Interop.WelleDorUnicode.ActionFlags flags, string objectAction, object arg)
        {
            DebugLogSyncPoint("ObjectAction", string.Format("Object: {0} \t Action: {1}", objectName, objectAction));

            // This overload returns a value, so it runs synchronously. The void ObjectAction
            // overload is queued instead.
            return RunSynchronously(() => _chart.ObjectAction<T>(objectName, flags, objectAction, arg));
        }

        /// <inheritdoc />
        public bool ResolveDrawStyleNames(IEnumerable<long> drawStyleIds, ref IDictionary<long, string> drawStyleNamesById)
        {
            // Only timed: the queue is not drained and the call is not marshalled, so it runs on
            // the caller's thread against the chart as it currently stands.
            using (_timer.CreateSnapshotScopeGuard("Resolving draw style names", TimerSectionToken))
            {
                return _chart.ResolveDrawStyleNames(drawStyleIds, ref drawStyleNamesById);
            }
        }

        /// <inheritdoc />
        public bool ResolveDrawStyleName(long drawStyleId, ref string drawStyleName)
        {
            using (_timer.CreateSnapshotScopeGuard("Resolving draw style names", TimerSectionToken))
            {
                return _chart.ResolveDrawStyleName(drawStyleId, ref drawStyleName);
            }
        }

        /// <summary>
        /// Drains and then calls the inner chart on the current thread, without marshalling to the
        /// UI thread. The ref array is updated in place by the inner chart.
        /// </summary>
        public void AdjustDataPoints(string AxisName, ref double[] currentLocations, double percentShift)
        {

            RunAllTasks();
            _chart.AdjustDataPoints(AxisName, ref currentLocations, percentShift);
        }

            /// <inheritdoc />
        public string GetLabelAt(string objName, LabelLocation location, LabelPosition position)
        {
            // Synchronous like the other getters, but it writes no debug sync-point entry before
            // blocking.
            return RunSynchronously(() => _chart.GetLabelAt(objName, location, position));
        }

        /// <inheritdoc />
        public bool GetLabelLocationVisible(string objName, LabelLocation location)
        {
            DebugLogSyncPoint("GetLabelLocationVisible", string.Empty);

            return RunSynchronously(() => _chart.GetLabelLocationVisible(objName, location));
        }

        /// <inheritdoc />
        public MemoryStream CreateBitmapStream(Size outputSize, int outputDpi)
        {
            DebugLogSyncPoint("CreateBitmapStream", string.Empty);

            // Queued commands are applied before the image is produced, so the export matches
            // everything requested so far.
            return RunSynchronously(() => _chart.CreateBitmapStream(outputSize, outputDpi));
        }

        /// <inheritdoc />
        public MemoryStream CreateMetafileStream(Size outputSize, int outputDpi)
        {
            DebugLogSyncPoint("CreateMetafileStream", string.Empty);

            return RunSynchronously(() => _chart.CreateMetafileStream(outputSize, outputDpi));
        }

        /// <inheritdoc />
        public MemoryStream CreatePdfStream(Size outputSize, int outputDpi)
        {
            DebugLogSyncPoint("CreatePdfStream", string.Empty);

            return RunSynchronously(() => _chart.CreatePdfStream(outputSize, outputDpi));
        }

        /// <inheritdoc />
        public MemoryStream CreateGifStream(Size outputSize, int outputDpi)
        {
            DebugLogSyncPoint("CreateGifStream", string.Empty);

            return RunSynchronously(() => _chart.CreateGifStream(outputSize, outputDpi));
        }

        /// <inheritdoc />
        public MemoryStream CreatePngStream(Size outputSize, int outputDpi)
        {
            DebugLogSyncPoint("CreatePngStream", string.Empty);

            return RunSynchronously(() => _chart.CreatePngStream(outputSize, outputDpi));
        }

        /// <inheritdoc />
        public MemoryStream CreateXmlStream()
        {
            DebugLogSyncPoint("CreateXmlStream", string.Empty);

            // The XML export also drains first, so it describes the chart after all queued
            // commands.
            return RunSynchronously(() => _chart.CreateXmlStream());
        }

        /// <inheritdoc />
        public IEnumerable<KeyValuePair<string, double>> GetSliderInfo()
        {
            DebugLogSyncPoint("GetSliderInfo", string.Empty);

            // Slider info is read after the queue is emptied, so a pending SetSliderInfo or
            // MoveSlider is reflected.
            return RunSynchronously(() => _chart.GetSliderInfo());
        }

        /// <inheritdoc />
        public void RenderToBitmap(SafeHBitmap bitmap)
        {
            // Drains and renders on the current thread without marshalling, like AdjustDataPoints.
            RunAllTasks();
            _chart.RenderToBitmap(bitmap);
        }

        /// <inheritdoc />
        public void CopyToClipboard(ChartClipboardFormat format)
        {
            // Goes through RunSynchronously, so the copy happens after queued commands and, when
            // possible, on the UI thread.
            RunSynchronously(() => _chart.CopyToClipboard(format));
        }

        #endregion

        /// <inheritdoc />
        public void Dispose()
        {
            // A second call does nothing.
            if (_isDisposed)
            {
                return;
            }

            // drain all tasks.
            Action a;
            // Discards queued commands without running them, so work queued off the UI thread and
            // never drained is lost on dispose.
            while (_tasksToRun.TryDequeue(out a))
            {
            }

            // The inner chart is disposed before the flag is set. If disposing it throws,
            // _isDisposed stays false and a later call tries again.
            _chart.Dispose();

            _isDisposed = true;
        }
    }
}
