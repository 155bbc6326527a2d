using log4net;

using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading.Tasks;

using System.Windows.Input;
using System.Windows.Threading;

using BelreVo.Interop.apwReferenceManager;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Platform.Application.ICS.Application;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.StartupTimingManager;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Utilities.Atlas;
using NotNullAttribute = JetBrains.Annotations.NotNullAttribute;
using CanBeNullAttribute = JetBrains.Annotations.CanBeNullAttribute;


namespace BelreVo.Platform.Application.ICS.Coi
{
    /// <summary>
    /// COI-COM interface for IC.
    /// </summary>
    /// <seealso cref="ICoiComponent" />
    [ProgId("IC.CoiComponent")]
    [ComVisible(true)]
    [Guid("D5970ABB-B47C-4D54-941A-362AD612C9F8")]
    public class IcsCoiComponent : ICoiComponent
    {
        #region Constants

        /// <summary>
        /// Reason for the application startup system to display to
        /// diagnostic tools.
        /// </summary>
        private const string RefreshStartupReason = "Refresh Chart (Office)";

        /// <summary>
        /// Reason for the application startup system to display to
        /// diagnostic tools.
        /// </summary>
        private const string EditStartupReason = "Edit Chart (Office)";

        /// <summary>
        /// Identifier for an event that should open the edit
        /// dialog.
        /// </summary>
        public const string EditActionId = "IC.Edit";

        /// <summary>
        /// Identifier for an event that should refresh the chart
        /// in place.
        /// </summary>
        public const string RefreshActionId = "IC.Refresh";

        /// <summary>
        /// Name of the `ICoiEvent` property containing the chart document
        /// XML to refresh/edit.
        /// </summary>
        public const string InputDocumentPropertyName = "ChartDocument";

        /// <summary>
        /// Name of the `ICoiEvent` property containing state checkpoint
        /// passed to the application from the host.
        /// </summary>
        /// <remarks>
        /// This actually used to be opaque, but everyone abuses it and
        /// opens Outlook in the ribbon to retrieve it, so it's now
        /// just a context item for the application.
        /// </remarks>
        public const string InputStateCheckpointPropertyName = "ChartStateCheckpoint";

        /// <summary>
        /// Name of the `ICoiEvent` property where IC outputs the
        /// updated chart XML.
        /// </summary>
        public const string OutputChartXmlPropertyName = "ChartXml";

        #endregion

        #region Statics

        /// <summary>
        /// Logger for use within the COI component, for initialization and
        /// communcation with the host.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(type: typeof(IcsCoiComponent));

        #endregion

        #region COM Interface

        /// <summary>
        /// Reference to the COI/COM interface used to communicate and get
        /// service handles to the host application.
        /// </summary>
        /// <remarks>
        /// It's a required property in the IDL file for the interface.
        /// </remarks>
        private ICoiDirectorInternal _coiDirectorInternal;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes static members of the <see cref="IcsCoiComponent"/> class.
        /// </summary>
        static IcsCoiComponent()
        {
            // Set once per AppDomain before any instance exists, so every later exception handled
            // through ExceptionExtentions sees that it runs inside the COI component.
            ExceptionExtentions.FromCoiComponent = true;
        }

        /// <summary>
        /// Initializes an instance of the <see cref="IcsCoiComponent"/> class.
        /// </summary>
        public IcsCoiComponent()
        {
            
        }

        #endregion

        #region Fields

        /// <summary>
        /// Flag for whether or not the component is already processing an event.
        /// </summary>
        private bool _isProcessingEvent;

        /// <summary>
        /// Reference to the edit chart that is currently in use.
        /// </summary>
        private EditChartWindow _currentEditWindow;

        #endregion

        #region Properties

        /// <summary>
        /// Reference to the COI/COM interface used to communicate and get
        /// service handles to the host application.
        /// </summary>
        /// <remarks>
        /// It's a required property in the IDL file for the interface.
        /// </remarks>
        public ICoiDirectorInternal CoiDirectorInternal
        {
            // The host sets this property before sending commands, and both handlers pass it into
            // OfficeServiceProviderPopulator, whose contract requires it to be non-null.
            get { return _coiDirectorInternal; }
            set {
                // Shutdown mode is fixed before the director is stored, so it is already in place
                // when the first event is handled.
                AppDomainEnvironment.FixShutdownMode();
                _coiDirectorInternal = value;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Processes the command.
        /// </summary>
        /// <param name="evt">The event.</param>
        public void ProcessCommand(ICoiEvent evt)
        {
            // The output property is cleared first so that an event that is ignored, rejected or
            // canceled never carries stale chart XML back to the host.
            Log.InfoFormat(format: "Received event '{0}'", arg0: evt.ActionID);
            evt.SetProperty(OutputChartXmlPropertyName, null);
            // Handlers pump a nested dispatcher frame, so the host can re-enter ProcessCommand on
            // the same thread while an event is still running. A second event is dropped instead
            // of nested.
            if (_isProcessingEvent)
            {
                Log.Info(message: "Received event while already processing another; ignoring");
                // When an edit is open, the re-entrant event brings the existing window forward
                // instead of opening another one.
                if (_currentEditWindow != null)
                {
                    _currentEditWindow.Activate();
                }
                return;
            }
            _isProcessingEvent = true;
            try
            {
                DispatchEvent(evt: evt);
            }
            finally
            {
                // Resetting the flag in finally lets the component accept later events even after
                // a handler throws.
                _isProcessingEvent = false;
            }
        }

        /// <summary>
        /// Dispatches the event to the appropriate responder.
        /// </summary>
        /// <param name="evt">The event.</param>
        private void DispatchEvent(ICoiEvent evt)
        {
            // The output is cleared again so that DispatchEvent also leaves no stale result when
            // it is called on its own.
            evt.SetProperty(OutputChartXmlPropertyName, null);

            Func<string, string, IcsCoiResult> dispatch = null;
            // Action IDs are matched ordinally and case-sensitively. Any other ID, including null,
            // finds no handler and is logged and ignored.
            if (string.Equals(a: evt.ActionID, b: EditActionId, comparisonType: StringComparison.Ordinal))
            {
                dispatch = EditChart;
            }
            else if (string.Equals(a: evt.ActionID, b: RefreshActionId, comparisonType: StringComparison.Ordinal))
            {
                dispatch = RefreshChart;
            }
            if (dispatch == null)
            {
                Log.ErrorFormat(format: "No handler exists for the '{0}' event; ignoring", arg0: evt.ActionID);
                return;
            }

            // Retrieve the required inputs. 
            string document = null;
            string stateCheckpoint = null;
            try
            {
                // GetProperty throws when the property is absent, so absence and wrong type are
                // reported separately. A non-string value becomes null through the "as" cast.
                document = evt.GetProperty(InputDocumentPropertyName) as string;
            }
            catch (Exception error)
            {
                Log.Error(message: String.Format(format: "'{0}' event invocation did not provide "
                                                        + "the '{1}' argument; ignoring",
                                                  arg0: evt.ActionID, arg1: InputDocumentPropertyName),
                          exception: error);
                return;
            }
            try
            {
                stateCheckpoint = evt.GetProperty(InputStateCheckpointPropertyName) as string;
            }
            catch (Exception error)
            {
                Log.Error(message: String.Format(format: "'{0}' event invocation did not provide "
                                                        + "the '{1}' argument; ignoring",
                                                  arg0: evt.ActionID,
                                                  arg1: InputStateCheckpointPropertyName),
                          exception: error);
                return;
            }
            // Both inputs must be non-null strings, because both handlers require non-null
            // arguments. Only the first missing name is logged, with the document checked first.
            if (document == null || stateCheckpoint == null)
            {
                Log.ErrorFormat(format: "'{0}' event invocation did provided the wrong type of "
                                        + "object for the '{1}' argument; ignoring.",
                                arg0: evt.ActionID,
                                arg1: (document == null ? InputDocumentPropertyName : InputStateCheckpointPropertyName));
                return;
            }

            // Initialize the component.
            IcsCoiResult result = dispatch(arg1: document, arg2: stateCheckpoint);
            // A null result counts as a cancel, and the output property stays null.
            if (result == null)
            {
                Log.InfoFormat(format: "'{0}' handler operation was canceled", arg0: evt.ActionID);
                return;
            }

            // Return the updated chart XML.
            Log.InfoFormat(format: "'{0}' operation completed; returning the updated chart", arg0: evt.ActionID);
            evt.SetProperty(OutputChartXmlPropertyName, result.ChartXml);
        }

        /// <summary>
        /// Initializes the component and opens the chart builder.
        /// </summary>
        /// <param name="document">The document being edited.</param>
        /// <param name="stateCheckpoint">Host-provided context information.</param>
        /// <returns>
        /// Data produced from the editing operation.
        /// </returns>
        [Pure]
        private IcsCoiResult EditChart([NotNull] string document, [NotNull] string stateCheckpoint)
        {
            Contract.Requires(document != null);
            Contract.Requires(stateCheckpoint != null);
            Contract.Ensures(Contract.Result<IcsCoiResult>() != null);
            // Usage logging is attempted before any setup, so it is recorded even if startup later
            // fails.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "CoiEditChart", () => { return true; });
            IStartupTimer timer = CreateStartupTimer(startupReason: EditStartupReason);

            // The real window is the shell, so the application renders into it and sets
            // window.Result when it closes.
            var window = new EditChartWindow();
            
            // The host director is handed to the service populator, which exports it to MEF so
            // that composed parts can reach host services.
            var app = new IcsCoiApplication(startupTimer: timer, window: window, serviceProviderPopulator: new OfficeServiceProviderPopulator(timer: timer, coiDirector: CoiDirectorInternal),
                hostSettings: new ExternalMarqueeHostSettings());

            // Bind the shell view model to the window.
            app.Bind<IcsCoiApplication, Application.Shell.ShellViewModel>(a => a.ShellViewModel, a => window.DataContext = a, true);
            
            // Start the application and wait until it returns before using the
            // session.
            app.StartupAsync().Then(() => app.LoadChartAsync(activeChartJson: document, checkpointXml: stateCheckpoint));

            // Present the UI and wait for the user to close the window.
            bool? result;
            // The COI call blocks the host's message loop. A nested DispatcherFrame keeps WPF
            // input and rendering alive until the window closes, and Show plus PushFrame act as a
            // modal wait that never leaves this thread.
            try
            {
                // Published only while the frame is pumping, so a re-entrant event can activate
                // this window.
                _currentEditWindow = window;

                var frame = new DispatcherFrame();
                window.Closed += (s, e) => { frame.Continue = false; };
                window.Show();
                Dispatcher.PushFrame(frame: frame);
                // A null Result, for example when the window is closed without OK, is treated as
                // unsuccessful by GetValueOrDefault below.
                result = window.Result;

                // This is not reached on an exception. The catch rethrows, so the cleared
                // reference matters only on the normal path.
                _currentEditWindow = null;
            }
            catch (Exception error)
            {
                Log.Error(message: "Unhandled exception on UI thread", exception: error);
                // The window is closed so that it does not stay orphaned after its frame has
                // unwound, then the exception propagates to the COM caller.
                window.Close();
                throw;
            }

            // Dispose and return the output.
            app.Close(acceptChanges: result.GetValueOrDefault());
            app.ClearDataFetcherCache();

            return app.Result;
        }

        /// <summary>
        /// Initializes the component and refreshes the chart.
        /// </summary>
        /// <param name="document">The document being edited.</param>
        /// <param name="stateCheckpoint">Host-provided context information.</param>
        /// <returns>Data produced from the refresh operation.</returns>
        [Pure]
        private IcsCoiResult RefreshChart([NotNull] string document, [NotNull] string stateCheckpoint)
        {
            Contract.Requires(document != null);
            Contract.Requires(stateCheckpoint != null);
            Contract.Ensures(Contract.Result<IcsCoiResult>() != null);

            LogUsageUtilities.TryLogAsJsonValue(eventName: LoggingConstants.UsageLogging, propertyName: "CoiRefreshChart", propertyValueGetter: () => true);
            IStartupTimer timer = CreateStartupTimer(startupReason: RefreshStartupReason);

            // A headless shell lets the same application pipeline run with no visible window
            // during a refresh.
            var shell = new NullApplicationWindow();

            var app = new IcsCoiApplication(startupTimer: timer, window: shell, serviceProviderPopulator: new OfficeServiceProviderPopulator(timer: timer, coiDirector: CoiDirectorInternal),
         hostSettings: new ExternalMarqueeHostSettings());

            // Start the application and wait until it returns before using the
            // session.
            Task task = app.StartupAsync().Then(() => app.LoadChartAsync(activeChartJson: document, checkpointXml: stateCheckpoint));

            // The main event loop is blocked, servicing the COI call, so pump
            // until we're done with the chart load.
            Mouse.OverrideCursor = Cursors.Wait;
            // The frame ends once the load task finishes, whether it succeeds, faults or is
            // canceled, because ContinueWith runs in all three cases. A failure is not surfaced
            // here.
            var frame = new DispatcherFrame();
            task.ContinueWith(_ => frame.Continue = false);
            Dispatcher.PushFrame(frame: frame);
            Mouse.OverrideCursor = null;

            // Dispose and return the output.
            app.Close(acceptChanges: true);

            return app.Result;
        }

        /// <summary>
        /// Creates a configured instance of the startup timing spy.
        /// </summary>
        /// <param name="startupReason">
        /// A string providing the hosting scenario context (refresh/edit).
        /// </param>
        /// <returns>
        /// A configured <see cref="IStartupTimer"/> instance for use in the
        /// component.
        /// </returns>
        [Pure]
        [NotNull]
        private IStartupTimer CreateStartupTimer(string startupReason)
        {
            Contract.Requires(startupReason != null);
            // The table name includes the assembly version, so startup timings from different
            // builds stay separate.
            var tokenTimerDatabase = new TokenTimerDatabase(name: $"IC (COI) - {AssemblyInfo.Version} - Startup");
            var tokenTimer = new TokenTimer(database: tokenTimerDatabase, instanceId: StartupTimingManager.Instance.GetNewInstanceId(),
                                            guid: StartupTimingManager.Instance.GetCurrentSessionGuid());
            // The token is checked in with the process-wide StartupTimingManager before being
            // wrapped, so it joins the current session.
            StartupTimingManager.Instance.CheckIn(timer: tokenTimer);
            IStartupTimer timer = BelreVo.Platform.Application.ICS.General.StartupTimer.Create(tokenTimer: tokenTimer);
            timer.StartupReason = startupReason;
            // The Process handle is disposed right after reading its name. The lowercase name
            // records which host process loaded the component.
            using (Process currentProcess = Process.GetCurrentProcess())
            {
                timer.HostProcess = currentProcess.ProcessName.ToLowerInvariant();
            }
            return timer;
        }

        #endregion
    }
}
