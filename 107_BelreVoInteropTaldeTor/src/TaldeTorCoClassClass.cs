// Managed implementation of 107's coclass TaldeTorCoClassClass: the program's online components
// monitor, which keeps the installation up to date. An update check reads what the update server
// offers: latest.json at the address of HKEY_CURRENT_USER\Software\BelreVo\Update, value
// UpdateServerUrl (an http address or a folder), names the current version ("Version"), its
// configuration of the online components ("Config"), its installer ("Msi") and the versions that
// are retired ("RetiredBelow") or soon retired ("SoonRetiredBelow"). When the offered version is
// not the version of the user's configuration (OnlineComponentsAPI), the check downloads the
// installer (for a retirement update, or when no configuration is offered) into the cache's Updates
// folder, else the configuration beside the current one as its pending upgrade. The events tell each
// step on the checking thread.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Threading;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Interop.OnlineComponentsAPI;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.TaldeTor
{
    [ComVisible(true)]
    public partial class TaldeTorCoClassClass
    {
        /// <summary>
        /// Registry key that ServerUrl reads UpdateServerUrl from; RunUpdate also quotes it in the
        /// error it throws when that value is missing or empty.
        /// </summary>
        private const string UpdateKey = @"HKEY_CURRENT_USER\Software\BelreVo\Update";
        /// <summary>
        /// Name under which a downloaded configuration is saved in the BelreVoDir folder; each
        /// configuration download overwrites the file from an earlier check.
        /// </summary>
        private const string PendingUpgradeConfigFile = "PendingUpgrade.ini";

        private readonly object _lock = new object();
        /// <summary>
        /// Starts as OCSTATE_GOOD; once Shutdown sets OCSTATE_DISABLED, SetState leaves it there
        /// for the object's lifetime.
        /// </summary>
        private OC_STATE _state = OC_STATE.OCSTATE_GOOD;
        private Thread _updateThread;
        /// <summary>
        /// Last latest.json parsed by ReadOffer, null until a read succeeds; a later read that
        /// fails or finds no server leaves it unchanged, and CheckRetirement(false) answers from
        /// it.
        /// </summary>
        private JObject _offer;
        /// <summary>
        /// Full path of the last installer whose download returned, null until then;
        /// RemoveOldVersions spares this file and GetLatestMSIPath hands it out.
        /// </summary>
        private string _latestMsiPath;
        /// <summary>
        /// Written by Shutdown on the caller's thread and read by the checking thread between
        /// steps; volatile makes the write visible there without taking _lock.
        /// </summary>
        private volatile bool _shutdown;

        /// <summary>
        /// Backing delegates of the thirteen events, combined and split by the accessors below.
        /// Raise invokes them with no arguments, except _onError, which RunUpdate calls with the
        /// exception's message.
        /// </summary>
        private ITaldeTorEvents_OnErrorEventHandler _onError;
        private ITaldeTorEvents_OnInfoEventHandler _onInfo;
        private ITaldeTorEvents_OnWarningEventHandler _onWarning;
        private ITaldeTorEvents_OnUpdateCompleteEventHandler _onUpdateComplete;
        private ITaldeTorEvents_OnConfigDownloadStartedEventHandler _onConfigDownloadStarted;
        private ITaldeTorEvents_OnConfigDownloadCompleteEventHandler _onConfigDownloadComplete;
        private ITaldeTorEvents_OnPatchDownloadStartedEventHandler _onPatchDownloadStarted;
        private ITaldeTorEvents_OnPatchDownloadCompleteEventHandler _onPatchDownloadComplete;
        private ITaldeTorEvents_OnOCUpdateReadyEventHandler _onOCUpdateReady;
        private ITaldeTorEvents_OnMsiDownloadStartedEventHandler _onMsiDownloadStarted;
        private ITaldeTorEvents_OnMsiDownloadCompleteEventHandler _onMsiDownloadComplete;
        private ITaldeTorEvents_OnUpdateFailedEventHandler _onUpdateFailed;
        private ITaldeTorEvents_OnNoUpdateEventHandler _onNoUpdate;

        /// <summary>
        /// Implementing declarations of the partial events. Delegate combination keeps duplicates:
        /// a handler added twice runs twice per event, and one remove takes off only its last
        /// occurrence.
        /// </summary>
        public virtual partial event ITaldeTorEvents_OnErrorEventHandler OnError { add { _onError += value; } remove { _onError -= value; } }
        public virtual partial event ITaldeTorEvents_OnInfoEventHandler OnInfo { add { _onInfo += value; } remove { _onInfo -= value; } }
        public virtual partial event ITaldeTorEvents_OnWarningEventHandler OnWarning { add { _onWarning += value; } remove { _onWarning -= value; } }
        public virtual partial event ITaldeTorEvents_OnUpdateCompleteEventHandler OnUpdateComplete { add { _onUpdateComplete += value; } remove { _onUpdateComplete -= value; } }
        public virtual partial event ITaldeTorEvents_OnConfigDownloadStartedEventHandler OnConfigDownloadStarted { add { _onConfigDownloadStarted += value; } remove { _onConfigDownloadStarted -= value; } }
        public virtual partial event ITaldeTorEvents_OnConfigDownloadCompleteEventHandler OnConfigDownloadComplete { add { _onConfigDownloadComplete += value; } remove { _onConfigDownloadComplete -= value; } }
        public virtual partial event ITaldeTorEvents_OnPatchDownloadStartedEventHandler OnPatchDownloadStarted { add { _onPatchDownloadStarted += value; } remove { _onPatchDownloadStarted -= value; } }
        public virtual partial event ITaldeTorEvents_OnPatchDownloadCompleteEventHandler OnPatchDownloadComplete { add { _onPatchDownloadComplete += value; } remove { _onPatchDownloadComplete -= value; } }
        public virtual partial event ITaldeTorEvents_OnOCUpdateReadyEventHandler OnOCUpdateReady { add { _onOCUpdateReady += value; } remove { _onOCUpdateReady -= value; } }
        public virtual partial event ITaldeTorEvents_OnMsiDownloadStartedEventHandler OnMsiDownloadStarted { add { _onMsiDownloadStarted += value; } remove { _onMsiDownloadStarted -= value; } }
        public virtual partial event ITaldeTorEvents_OnMsiDownloadCompleteEventHandler OnMsiDownloadComplete { add { _onMsiDownloadComplete += value; } remove { _onMsiDownloadComplete -= value; } }
        public virtual partial event ITaldeTorEvents_OnUpdateFailedEventHandler OnUpdateFailed { add { _onUpdateFailed += value; } remove { _onUpdateFailed -= value; } }
        public virtual partial event ITaldeTorEvents_OnNoUpdateEventHandler OnNoUpdate { add { _onNoUpdate += value; } remove { _onNoUpdate -= value; } }

        public virtual partial void StartUpdateThread()
        {
            // TIME differs from RETIREMENT_UPDATE only in RunUpdate's choice between installer and
            // configuration, where it acts like FORCE_UPDATE.
            StartUpdateThread2(UPDATE_THREAD_REASON.TIME);
        }

        /// <summary>
        /// Checks for an update on the caller's thread.
        /// </summary>
        public virtual partial void Update()
        {
            // Runs whether or not a background check from StartUpdateThread2 is alive, and raises
            // the events on this thread; a failure inside the check ends in OnError and
            // OnUpdateFailed instead of an exception here.
            RunUpdate(UPDATE_THREAD_REASON.FORCE_UPDATE);
        }

        /// <summary>
        /// Deletes the downloaded installers other than the latest.
        /// </summary>
        public virtual partial void RemoveOldVersions()
        {
            var folder = UpdatesFolder;
            if (!Directory.Exists(folder))
                return;
            // Only .msi files directly in the folder are considered, compared by full path,
            // ignoring case. With a.msi and b.msi in Updates and _latestMsiPath ending in b.msi,
            // only a.msi is deleted; while _latestMsiPath is null, every .msi there is deleted.
            foreach (var installer in Directory.GetFiles(folder, "*.msi").Where(f => !string.Equals(f, _latestMsiPath, StringComparison.OrdinalIgnoreCase)))
                File.Delete(installer);
        }

        /// <summary>
        /// Whether the process that asks to be watched is running.
        /// </summary>
        public virtual partial bool CheckStartup(int pid)
        {
            try
            {
                // GetProcessById throws ArgumentException when no process has this id, and the
                // using disposes the Process right away; a running process still yields false
                // after Shutdown.
                using (Process.GetProcessById(pid))
                    return !_shutdown;
            }
            catch (ArgumentException)
            {
                return false;
            }
        }

        /// <summary>
        /// Stops the monitor: a running check raises no more events.
        /// </summary>
        public virtual partial void Shutdown()
        {
            _shutdown = true;
            // _shutdown is set first, so a running check stops raising events at once; the state
            // change goes through _lock like every other write of _state.
            lock (_lock)
                _state = OC_STATE.OCSTATE_DISABLED;
        }

        public virtual partial OC_STATE CheckStatus()
        {
            lock (_lock)
                return _state;
        }

        /// <summary>
        /// The retirement of the user's version, from the update server's latest offer (read again
        /// when doWebCheck is set): not retired when nothing is known.
        /// </summary>
        public virtual partial RETIREMENT_STATUS CheckRetirement(bool doWebCheck)
        {
            // With doWebCheck the offer is fetched now, and a network or JSON failure propagates
            // to the caller; without it, the last offer from any earlier read is used, null if
            // there was none.
            var offer = doWebCheck ? ReadOffer() : _offer;
            var version = CurrentVersion();
            if (offer == null || version == null)
                return RETIREMENT_STATUS.NOT_RETIRED;
            // A key absent from the offer casts to null, for which IsBelow is false. RETIRED is
            // tested first: version 2.3 with RetiredBelow 2.5 gives RETIRED; with RetiredBelow 2.0
            // and SoonRetiredBelow 2.5 it gives SOON_RETIRED.
            if (IsBelow(version, (string)offer["RetiredBelow"]))
                return RETIREMENT_STATUS.RETIRED;
            if (IsBelow(version, (string)offer["SoonRetiredBelow"]))
                return RETIREMENT_STATUS.SOON_RETIRED;
            return RETIREMENT_STATUS.NOT_RETIRED;
        }

        public virtual partial void GetLatestMSIPath(out string fullpath)
        {
            // Empty when no installer download has finished in this object's lifetime.
            fullpath = _latestMsiPath ?? string.Empty;
        }

        public virtual partial void RetirementUpdate()
        {
            // When the offer names both an installer and a configuration, this reason makes
            // RunUpdate take the installer; a check that is already running absorbs the call,
            // whatever its reason.
            StartUpdateThread2(UPDATE_THREAD_REASON.RETIREMENT_UPDATE);
        }

        /// <summary>
        /// A per-user installation can be updated by its user; a per-machine one (Setup value
        /// PerMachineInstall 1) only by an administrator.
        /// </summary>
        public virtual partial bool UserCanRunUpdate()
        {
            // GetValue yields the default 0 when the value is absent and null when the key is
            // absent, and both count as per-user.
            var perMachine = Registry.GetValue(@"HKEY_CURRENT_USER\Software\BelreVo\Setup", "PerMachineInstall", 0);
            // Object.Equals against a boxed int 1 matches a DWORD value of 1 only; a string value
            // "1" reads as per-user.
            if (!Equals(perMachine, 1))
                return true;
            // Tests the current token; under User Account Control an administrator's process that
            // is not elevated is normally not in the Administrators role, so the answer is false.
            using (var identity = WindowsIdentity.GetCurrent())
                return new WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator);
        }

        /// <summary>
        /// Starts the update dialog (TelneTec.exe beside the program's assemblies).
        /// </summary>
        public virtual partial void StartUpdateDialog()
        {
            // The folder comes from FDSFileLocationsClass under the name ProgramDir; Process.Start
            // throws if TelneTec.exe is not there, and with UseShellExecute false the file is run
            // directly rather than opened through the shell.
            var programDir = new FDSFileLocationsClass().getFileLocationsDirectory("ProgramDir");
            Process.Start(new ProcessStartInfo(Path.Combine(programDir, "TelneTec.exe")) { UseShellExecute = false });
        }

        /// <summary>
        /// Checks for an update on a thread of its own; a check already running is not doubled.
        /// </summary>
        public virtual partial void StartUpdateThread2(UPDATE_THREAD_REASON reason)
        {
            // Checking IsAlive and starting the thread under one lock keeps two concurrent calls
            // from starting two checks.
            lock (_lock)
            {
                // A request while a check runs is dropped, not queued: RetirementUpdate during a
                // TIME check starts nothing, and the running check keeps its own reason.
                if (_updateThread != null && _updateThread.IsAlive)
                    return;
                // A background thread does not keep the process alive at exit; the lambda carries
                // reason into the new thread.
                _updateThread = new Thread(() => RunUpdate(reason)) { IsBackground = true, Name = "Online components update" };
                _updateThread.Start();
            }
        }

        private void RunUpdate(UPDATE_THREAD_REASON reason)
        {
            try
            {
                // DOWNLOADING with OnConfigDownloadStarted covers the read of latest.json, and
                // exactly one of the two download branches follows it.
                SetState(OC_STATE.OCSTATE_DOWNLOADING);
                Raise(_onConfigDownloadStarted);
                var offer = ReadOffer();
                if (offer == null)
                    throw new InvalidOperationException("No update server is set (" + UpdateKey + ", UpdateServerUrl)");
                Raise(_onConfigDownloadComplete);

                var offered = (string)offer["Version"];
                var msi = (string)offer["Msi"];
                var config = (string)offer["Config"];
                // Any difference in version text counts as an update, an older offer included.
                // Offered 3.1 with current 3.1 ends here with OnNoUpdate; offered 3.2 while
                // CurrentVersion is null goes on, because null never equals it.
                if (string.IsNullOrEmpty(offered) || string.Equals(offered, CurrentVersion(), StringComparison.OrdinalIgnoreCase)
                    || (string.IsNullOrEmpty(msi) && string.IsNullOrEmpty(config)))
                {
                    SetState(OC_STATE.OCSTATE_GOOD);
                    Raise(_onNoUpdate);
                    return;
                }

                // Traced: Msi and Config both set with TIME or FORCE_UPDATE take the
                // configuration; the same offer with RETIREMENT_UPDATE takes the installer; only
                // Msi set takes the installer, and only Config set takes the configuration, for
                // any reason.
                if (!string.IsNullOrEmpty(msi) && (reason == UPDATE_THREAD_REASON.RETIREMENT_UPDATE || string.IsNullOrEmpty(config)))
                {
                    SetState(OC_STATE.OCSTATE_MSI_DOWNLOADING);
                    Raise(_onMsiDownloadStarted);
                    Directory.CreateDirectory(UpdatesFolder);
                    // Only the last path segment of the offered name becomes the local file name:
                    // Msi builds/app-3.2.msi is fetched from the server's builds folder and saved
                    // as Updates\app-3.2.msi.
                    var installer = Path.Combine(UpdatesFolder, Path.GetFileName(msi));
                    Download(msi, installer);
                    // Set only after DownloadFile returns, so a failed download keeps the previous
                    // path for RemoveOldVersions and GetLatestMSIPath.
                    _latestMsiPath = installer;
                    SetState(OC_STATE.OCSTATE_PENDING_UPGRADE_MSI);
                    Raise(_onMsiDownloadComplete);
                }
                else
                {
                    SetState(OC_STATE.OCSTATE_OVERLAY_DOWNLOADING);
                    Raise(_onPatchDownloadStarted);
                    var belreVoDir = new FDSFileLocationsClass().getFileLocationsDirectory("BelreVoDir");
                    Directory.CreateDirectory(belreVoDir);
                    Download(config, Path.Combine(belreVoDir, PendingUpgradeConfigFile));
                    // Unlike the installer branch, the completion event comes before the state
                    // change, so an OnPatchDownloadComplete handler still reads
                    // OCSTATE_OVERLAY_DOWNLOADING from CheckStatus, while an OnMsiDownloadComplete
                    // handler reads OCSTATE_PENDING_UPGRADE_MSI.
                    Raise(_onPatchDownloadComplete);
                    SetState(OC_STATE.OCSTATE_PENDING_UPGRADE_OVERLAY);
                    Raise(_onOCUpdateReady);
                }
                // Raised after either download branch, but not on the OnNoUpdate path.
                Raise(_onUpdateComplete);
            }
            catch (Exception e)
            {
                // Also reached when an event handler throws, since Raise runs inside the try;
                // DynamicInvoke wraps such an exception in TargetInvocationException, whose
                // generic message is what OnError then receives.
                SetState(OC_STATE.OCSTATE_ERROR);
                // _onError takes the message, so it is invoked directly rather than through Raise,
                // which passes no arguments.
                if (!_shutdown)
                    _onError?.Invoke(e.Message);
                Raise(_onUpdateFailed);
            }
        }

        /// <summary>
        /// DynamicInvoke is called with no arguments, and a null delegate means no subscriber.
        /// _shutdown is checked on each call, so after Shutdown a check raises no further events
        /// even though its remaining steps still run.
        /// </summary>
        private void Raise(Delegate handler)
        {
            if (!_shutdown && handler != null)
                handler.DynamicInvoke();
        }

        private void SetState(OC_STATE state)
        {
            lock (_lock)
            {
                // OCSTATE_DISABLED is terminal: once Shutdown sets it, the checking thread's later
                // steps, including its error path, leave it unchanged.
                if (_state != OC_STATE.OCSTATE_DISABLED)
                    _state = state;
            }
        }

        private JObject ReadOffer()
        {
            // Read from the registry on each call, so a changed UpdateServerUrl takes effect at
            // the next check.
            var server = ServerUrl;
            if (string.IsNullOrEmpty(server))
                return null;
            using (var client = new WebClient())
                _offer = JObject.Parse(client.DownloadString(Combine(server, "latest.json")));
            return _offer;
        }

        private void Download(string name, string file)
        {
            // ServerUrl is read again here, so the download uses the registry value of this
            // moment, not necessarily the one latest.json came from.
            using (var client = new WebClient())
                client.DownloadFile(Combine(ServerUrl, name), file);
        }

        private static string ServerUrl
        {
            // GetValue returns null when the key or the value is absent, and as string turns a
            // value of another type, such as a DWORD, into null too.
            get { return Registry.GetValue(UpdateKey, "UpdateServerUrl", null) as string; }
        }

        private static string UpdatesFolder
        {
            get { return Path.Combine(new FDSFileLocationsClass().getCacheDirectory(), "Updates"); }
        }

        private static Uri Combine(string server, string name)
        {
            // Trailing slashes are cut and one slash is added, so the base's last segment counts
            // as a folder: a base ending in upd, with or without a slash, resolves latest.json to
            // upd/latest.json, where without the slash Uri resolution would replace upd. A local
            // folder becomes a file URI, and an absolute name in the offer replaces the base
            // entirely.
            return new Uri(new Uri(server.TrimEnd('/', '\\') + "/"), name);
        }

        private static string CurrentVersion()
        {
            var config = new ConfigFileClass();
            config.LoadFromUsersCurrentConfig(false);
            var version = config.GetHeaderKeyValue("VERSION");
            // An empty VERSION becomes null, so RunUpdate's comparison never matches it and
            // CheckRetirement reports NOT_RETIRED.
            return string.IsNullOrEmpty(version) ? null : version;
        }

        private static bool IsBelow(string version, string limit)
        {
            Version current, bound;
            // False when the limit is empty or either text does not parse as a Version, which
            // needs two to four numeric parts, so a bare 3 never compares. Parts compare as
            // numbers: 3.9 is below 3.10, and 3.1 is below 3.1.0 because an absent build part
            // ranks under 0.
            return !string.IsNullOrEmpty(limit) && Version.TryParse(version, out current) && Version.TryParse(limit, out bound) && current < bound;
        }
    }
}
