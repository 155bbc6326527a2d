using System;
using System.Collections.Concurrent;
using System.Diagnostics.Contracts;
using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Interop.FDSSettingsDLL;
using System.Threading;
using System.Runtime.InteropServices;
using System.IO;
using System.Security;

namespace BelreVo.Platform.Application.ICS.General.StartupTimingManager
{

    public class StartupTimingManager
    {
        private const string TimingEnvironmentVariable = "ICS_TIMING";
        private const string PopupEnvironmentVariable = "ICS_POPUP_TIMING";
        private const string UIStartupTokenName = "UI Startup Section";

        private static readonly ILog Log = LogManager.GetLogger (typeof(StartupTimingManager));
        private static readonly Guid SessionGuid = Guid.NewGuid ();

        /// <summary>
        /// Backed by a stack, so Take returns the most recently queued ticket first, not the
        /// oldest.
        /// </summary>
        private readonly BlockingCollection<PrintTicket> _printingQueue =
            new BlockingCollection<PrintTicket> (new ConcurrentStack<PrintTicket> ());

        private readonly ConcurrentDictionary<TokenTimer, DateTime> _registeredTimers =
            new ConcurrentDictionary<TokenTimer, DateTime> ();

        private readonly TimingMode _timingMode;

        private readonly bool _isPopTimingLatchEnabled;

        /// <summary>
        /// Incremented by Interlocked, so the first ID handed out is 1; AtlasLogTimerPrinter
        /// reports instance 1 as a cold start.
        /// </summary>
        private int _instanceIdSeed;

        private volatile bool _isThirdpipeFailing;

        /// For now, we're using a singleton instance of this class; so create an instance here to do so.
        public static StartupTimingManager Instance {
            get {
                return InstanceLazy.Value;
            }
        }

        /// <summary>
        /// Lazily creates the singleton instance.
        /// </summary>
        private static readonly Lazy<StartupTimingManager> InstanceLazy = new Lazy<StartupTimingManager> (() => {
            return new StartupTimingManager ();
        });

        /// <summary>
        /// Initializes an instance and starts the background printing thread.
        /// </summary>
        public StartupTimingManager ()
        {
            // Both settings are read once, when the singleton is created, so later environment
            // changes have no effect until restart.
            _timingMode = GetTimingMode ();
            _isPopTimingLatchEnabled = GetIsTimingLatchEnabled ();

            // A background thread does not keep the process alive, so tickets still queued at exit
            // may never be written.
            var printThread = new Thread (PrintThreadLoop) {
                Name = "ICS Timing Printing Thread",
                IsBackground = true
            };

            printThread.SetApartmentState (ApartmentState.STA);
            printThread.Start ();
        }

        /// <summary>
        /// A class to manage messages sent to a background thread during shutdown.
        /// </summary>
        private class PrintTicket
        {
            /// <summary>
            /// The TokenTimer of the same thread tag that produced the StartupTimingMessageQueue. This
            /// value is copy assigned at the same time the reference is passed into the constructor,
            /// so there are no concerns about threading issues while reading it.
            /// </summary>
            /// <value>The timer.</value>
            public TokenTimer Timer { get; set; }

            /// <summary>
            /// If the message requires a file to be exported to, this will be the filename that will
            /// be used. If no file is necessary, such as when the message is a request to wait during
            /// a flush, this will be null / empty.
            /// </summary>
            /// <value>Name of the file.</value>
            public string FileName { get; set; }

            /// <summary>
            /// A flag determining the type of print that is being requested.
            /// </summary>
            /// <value>The print flags.</value>
            public PrintFlags PrintFlags { get; set; }

            /// <summary>
            /// The current timer mode when the print ticket was created.
            /// </summary>
            /// <value>The tag timing mode.</value>
            public TimingMode TicketTimingMode { get; set; }
        }

        /// <summary>
        /// Registers a timer and flags it when more than one timer instance is registered.
        /// </summary>
        public void CheckIn (TokenTimer timer)
        {
            Contract.Requires (timer != null);

            // Only a timer that was actually added can be flagged; registering the same timer
            // twice leaves it untouched.
            if (_registeredTimers.TryAdd (timer, timer.CreationTime)) {
                // A count above one means another timer is registered at the same time.
                if (_registeredTimers.Count > 1) {
                    timer.MultipleInstancesDetected = true;
                }
            }
        }

        /// <summary>
        /// This function is here to perform cleanup after any instance of TokenTimer is destroyed.
        /// While it's not technically required, it's a formality to ensure that no TokenTimer is
        /// created inside or passed through a CheckOut call.
        /// </summary>
        public void CheckOut (TokenTimer timer)
        {
            Contract.Requires (timer != null);

            DateTime creationTime;
            if (_registeredTimers.TryRemove (timer, out creationTime)) {
                // Any timer still registered after this removal means instances overlapped.
                if (_registeredTimers.Count > 0) {
                    timer.MultipleInstancesDetected = true;
                }
            }
        }

        public Guid GetCurrentSessionGuid ()
        {
            return SessionGuid;
        }

        public string UIStartupToken { get { return UIStartupTokenName; } }

        public int GetNewInstanceId ()
        {
            return Interlocked.Increment (ref _instanceIdSeed);
        }

        public bool IsPopupTimingLatchEnabled { get { return _isPopTimingLatchEnabled; } }

        /// <summary>
        /// Prints the to ICS Startup log folder.
        /// </summary>
        /// <param name="timer">Timer.</param>
        /// <param name="timingMode">Timing mode.</param>
        /// <param name="name">Name.</param>
        public void PrintToStartupLog (TokenTimer timer, TimingMode timingMode, string name, PrintFlags flags)
        {
            // The deep copy lets the caller keep using or dispose its timer while the print thread
            // works on the snapshot.
            this._printingQueue.Add (new PrintTicket {
                Timer = timer.DeepCopy (),
                FileName = name,
                PrintFlags = flags,
                TicketTimingMode = timingMode
            });
        }

        /// <summary>
        /// Prints the to ICS Startup log folder.
        /// </summary>
        /// <param name="timer">Timer.</param>
        /// <param name="timingMode">Timing mode.</param>
        /// <param name="name">Name.</param>
        public void PrintToStartupLog (TokenTimer timer, TimingMode timingMode, string name)
        {
            PrintToStartupLog (timer, timingMode, name, PrintFlags.PrintByThreads);
        }

        /// <summary>
        /// Prints the to ICS Startup log folder.
        /// </summary>
        /// <param name="timer">Timer.</param>
        /// <param name="timingMode">Timing mode.</param>
        public void PrintToStartupLog (TokenTimer timer, TimingMode timingMode)
        {
            // Default file name "{Name}.{InstanceId}", e.g. "Chart.3", which becomes Chart.3.csv.
            PrintToStartupLog (timer, timingMode, string.Format ("{0}.{1}", timer.Name, timer.InstanceId));
        }

        public void SetThirdpipeIsFailing ()
        {
            this._isThirdpipeFailing = true;
        }

        /// <summary>
        /// Reads from the user environment whether the popup timing latch is enabled.
        /// </summary>
        private static bool GetIsTimingLatchEnabled ()
        {
            try {
                var raw = Environment.GetEnvironmentVariable (PopupEnvironmentVariable, EnvironmentVariableTarget.User);
                if (string.IsNullOrEmpty (raw)) {
                    return false;
                } else {
                    // Only the exact string "1" turns the latch on; "true" or " 1" leave it off.
                    return raw.Equals ("1");
                }
            } catch (Exception) {
                return false;
            }
        }

        /// <summary>
        /// Reads the timing mode from the user environment.
        /// </summary>
        private static TimingMode GetTimingMode ()
        {
            var result = TimingMode.None;

            try {
                var raw = Environment.GetEnvironmentVariable (TimingEnvironmentVariable, EnvironmentVariableTarget.User);
                if (raw != null) {
                    // An unparsable value leaves result at None, because TryParse writes the
                    // default on failure; parsing ignores case.
                    Enum.TryParse (raw, true, out result);
                }
            } catch (NotSupportedException) {
                result = TimingMode.None;
            } catch (SecurityException) {
                result = TimingMode.None;
            }

            return result;
        }
        /// <summary>
        /// A function that defines a thread that will listen for a print ticket, and generate a print file based on its contents. This thread is meant to be saturating; that is, it will take as long as it needs to generate a print file based on the inner collection. This shouldn't be a problem because this thread will be the only thread still running during a close shutdown.
        /// </summary>
        private void PrintThreadLoop ()
        {
            string logsDirectory;
            try {
                // If the logs directory cannot be found the thread exits, and later tickets pile
                // up in the queue without ever being taken.
                logsDirectory = new FDSFileLocationsClass ().getLogsDirectory ();
            } catch (FileNotFoundException) {
                // if the file can't be found, exit.
                return;
            }

            if (string.IsNullOrWhiteSpace (logsDirectory)) {
                // looks like we can't really print.
                return;
            }

            while (true) {
                // Take blocks until a ticket is queued; the loop never ends and lives as long as
                // the process.
                var timerPrintTicket = this._printingQueue.Take ();
                var timer = timerPrintTicket.Timer;

                // Once set, the failing flag is stamped onto every timer printed afterwards.
                if (_isThirdpipeFailing) {
                    timer.IsThirdpipeFailing = true;
                }

                // print to Atlas
                if (timerPrintTicket.TicketTimingMode == TimingMode.Startup) {
                    // Usage logging depends only on the ticket's mode, not on the ICS_TIMING
                    // setting.
                    PrintToUsageLog (timer);
                }

                if (IsPrintingAllowedForThisMode (timerPrintTicket.TicketTimingMode)) {
                    try {
                        var fileName = timerPrintTicket.FileName;
                        var flags = timerPrintTicket.PrintFlags;
                        // The folder name is built from the current time per ticket, so tickets
                        // printed in different seconds go to different folders.
                        var fullDirectoryPath = GetFullDirectoryPath (logsDirectory);

                        if (!Directory.Exists (fullDirectoryPath)) {
                            Directory.CreateDirectory (fullDirectoryPath);
                        }

                        PrintTimingLogs (timer, flags, fullDirectoryPath, fileName);
                    } catch (IOException e) {
                        Log.Error ("Couldn't print timing file.", e);
                    } catch (UnauthorizedAccessException e) {
                        Log.Error ("Couldn't print timing file.", e);
                    }
                }

                // The print thread owns the copied timer and disposes it after use, whether or not
                // anything was written.
                timer.Dispose ();
            }
        }

        private bool IsPrintingAllowedForThisMode (TimingMode mode)
        {
            // Modes are treated as flags: a ticket prints only if it shares at least one bit with
            // the configured mode.
            return (mode & _timingMode) != TimingMode.None;
        }

        private void PrintTimingLogs (TokenTimer timer, PrintFlags flags, string logDirectoryPath, string coreFileName)
        {
            // by thread
            if ((flags & PrintFlags.PrintByThreads) != PrintFlags.None) {
                // FileMode.Create overwrites an existing file of the same name in the same session
                // folder.
                using (var outFileStream = new FileStream (Path.Combine (logDirectoryPath, coreFileName) + ".csv",
                                              FileMode.Create, FileAccess.Write)) {
                    var byThreadPrinter = new PrintByThreadsPrinter (outFileStream);
                    PrintWrapper (timer, byThreadPrinter);
                }
            }

            // by section
            if ((flags & PrintFlags.PrintBySections) != PrintFlags.None) {
                using (var outFileStream = new FileStream (Path.Combine (logDirectoryPath, coreFileName + "_sections.csv"),
                                              FileMode.Create, FileAccess.Write)) {
                    var byThreadThenSectionsPrinter = new PrintThreadsThenSectionsPrinter (outFileStream);
                    PrintWrapper (timer, byThreadThenSectionsPrinter);
                }
            }

            if ((flags & PrintFlags.PrintXml) != PrintFlags.None) {
                timer.TryDumpDatabaseToXml (Path.Combine (logDirectoryPath, string.Format ("{0}.{1}.xml", coreFileName, timer.InstanceId)));
            }
        }

        private static void PrintToUsageLog (TokenTimer timer)
        {
            var printer = new AtlasLogTimerPrinter ();
            PrintWrapper (timer, printer);
        }

        private static void PrintWrapper (TokenTimer timer, ITokenTimerDatabasePrinter printer)
        {
            try {
                // Printer failures are logged and swallowed so a single bad timer cannot stop the
                // print loop.
                timer.AcceptPrinter (printer);
            } catch (Exception e) {
                Log.Error ("Couldn't print timing file.", e);
            }
        }

        private string GetFullDirectoryPath (string logsDirectory)
        {
            var sessionTime = DateTime.Now;
            // Example: 2:05:09 PM on 3 July of year 2024 gives "2024-07-03T14.05.09"; dots replace
            // colons, which are not allowed in Windows paths.
            var sessionTimeToString = string.Format ("{0}-{1}-{2}T{3}.{4}.{5}",
                                          sessionTime.Year.ToString ("D4"),
                                          sessionTime.Month.ToString ("D2"),
                                          sessionTime.Day.ToString ("D2"),
                                          sessionTime.Hour.ToString ("D2"),
                                          sessionTime.Minute.ToString ("D2"),
                                          sessionTime.Second.ToString ("D2")
                                      );

            return Path.Combine (logsDirectory, sessionTimeToString);
        }
    }
}
