using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.Authentication;
using System.Security.Cryptography;
using System.Threading;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Interop.OnlineComponentsAPI;
using BelreVo.Platform.Presentation.Theming;
using BelreVo.Utilities.Atlas;

namespace PelvaRio
{
    [ComVisible(true), Guid("1F47D8AF-2F85-4A86-A3FF-FF0A3F32FBBF"),
     ClassInterface(ClassInterfaceType.None)]
    public class DisplayDialog : IDisplayDialog2, IDisplayDialog3, IDisplayDialog
    {
        /// <summary>
        /// Upper bound for a second caller waiting on a dialog already shown elsewhere: 10 * 60 *
        /// 1000 = 600000 ms.
        /// </summary>
        const int AuthDialogWaitTimeoutMs = 10 * 60 * 1000; // ten minutes

        /// <summary>
        /// Named with the Local prefix, so every process in the same session shares this event;
        /// manual reset keeps it set until a new dialog resets it.
        /// </summary>
        private static readonly System.Lazy<EventWaitHandle> _authSucceededEvent = new System.Lazy<EventWaitHandle>(() => new EventWaitHandle(false, EventResetMode.ManualReset, AuthSucceededEventName));

        private class Options
        {
            public IntPtr ParentHandle { get; private set; } = IntPtr.Zero;
            public WindowStartupLocation Location { get; private set; }
            public bool AllowAutoValidateReset { get; private set; }
            public static IntPtr DefaultParentHandle { get; set; }

            public static Options ModalDefault =>
                new Options()
                {
                    ParentHandle = IntPtr.Zero,
                    AllowAutoValidateReset = true,
                    Location = WindowStartupLocation.CenterScreen,
                    Modal = true
                };

            public static Options NonModalDefault =>
                new Options()
                {
                    ParentHandle = IntPtr.Zero,
                    AllowAutoValidateReset = true,
                    Location = WindowStartupLocation.CenterScreen,
                    Modal = false
                };

            private static IntPtr ProcessMainWindowHandle()
            {
                try
                {
                    using var p = System.Diagnostics.Process.GetCurrentProcess();
                    p.Refresh(); // needed to force updated MainWindowHandle value
                    return p.MainWindowHandle;
                }
                catch (Exception ex)
                {
                    Log.Error(ex);
                    return IntPtr.Zero;
                }
                
            }

            public bool Modal { get; private set; } = true;
        }

        /// <summary>
        /// Managed thread id of the thread that last took the mutex, or -1 when it is not held;
        /// volatile because it is read by threads that never took the lock.
        /// </summary>
        private static volatile int _owningThreadId = -1;

        private static Mutex _authDialogMutex;
        /// <summary>
        /// Named mutex shared by all processes in the session; holding it marks that a sign-in
        /// dialog is showing.
        /// </summary>
        private static Mutex AuthDialogMutex => _authDialogMutex ?? (_authDialogMutex = new Mutex(false, "Local\\BelreVo-Authentication-Dialog-Shown-Mutex"));

        /// <summary>
        /// Clears the owner id before releasing; a release from a thread that does not own the
        /// mutex throws and is only logged.
        /// </summary>
        private static void TryReleaseAuthDialogMutex()
        {
            _owningThreadId = -1;
            try
            {
                AuthDialogMutex.ReleaseMutex();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Acquires and at once releases the mutex, so true means no dialog was holding it at the
        /// moment of the wait or it closed within the timeout.
        /// </summary>
        private static bool WaitForAuthDialogMutex(int timeout)
        {
            var success = false;
            try
            {
                success = TryToLockAuthDialogMutex(timeout);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            finally
            {
                if (success)
                {
                    TryReleaseAuthDialogMutex();
                }
            }

            return success;
        }

        /// <summary>
        /// Waits for the other dialog to finish, then reads the shared success event while still
        /// holding the mutex, so the result belongs to the dialog that just closed.
        /// </summary>
        private static bool WaitForExistingDialogResult(int timeout)
        {
            var locked = false;
            var success = false;
            try
            {
                locked = TryToLockAuthDialogMutex(timeout);
                if (locked)
                {
                    success = WasAuthSuccessful();
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            finally
            {
                if (locked)
                {
                    TryReleaseAuthDialogMutex();
                }
            }

            return success;
        }

        /// <summary>
        /// A Win32 mutex is reentrant, so a probe or wait from the owning thread would succeed
        /// and wrongly report no dialog; the owner check makes it report "busy" instead.
        /// </summary>
        private static bool TryToLockAuthDialogMutex(int timeout)
        {
            if (Thread.CurrentThread.ManagedThreadId == _owningThreadId)
            {
                return false;
            }

            try
            {
                if (!AuthDialogMutex.WaitOne(timeout))
                {
                    return false;
                }

                _owningThreadId = Thread.CurrentThread.ManagedThreadId;
                return true;
            }
            catch (AbandonedMutexException)
            {
                // Handled by shim to prevent crashes due to abandoned mutex (caused by process crash)
                Log.Warn("Caught AbandonedMutexException; previous owner crashed - acquiring mutex");
                _owningThreadId = Thread.CurrentThread.ManagedThreadId;
                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// A zero-timeout probe; true when another thread or process holds the mutex, or when the
        /// calling thread already owns it.
        /// </summary>
        private static bool IsAuthDialogMutexLocked()
        {
            return !WaitForAuthDialogMutex(0);
        }

        /// <summary>
        /// Returns the modal dialog result, or true once a non-modal dialog is shown; any exception
        /// gives false.
        /// </summary>
        private bool ShowDialogImpl(Options options,
            Action<ApplicationViewModel> setupViewModel = null, IAuthDialogCallback callback = null)
        {
            try
            {
                var authServiceCaller = new AuthenticationServiceCaller();
                var dialogViewModel = options.Modal
                    ? new ApplicationViewModel(authServiceCaller, true, null)
                    : new ApplicationViewModel(authServiceCaller, false, callback);

                // Set property on viewmodel instead of passing ctor to avoid affecting versions used by other POs (e.g. Workstation)
                dialogViewModel.AllowAutoValidateReset = options.AllowAutoValidateReset;

                var view = new ApplicationView { DataContext = dialogViewModel };
                // Runs after the DataContext is set, so the caller can replace the current view
                // model before the window is shown.
                setupViewModel?.Invoke(dialogViewModel);

                // Owner, taskbar and startup location change only when a parent handle is given;
                // otherwise the window keeps its own defaults.
                if (options.ParentHandle != IntPtr.Zero)
                {
                    Log.Debug("OtpResyncAuthDialog|Parent=" + options.ParentHandle.ToString());
                    new WindowInteropHelper(view).Owner = options.ParentHandle;
                    view.ShowInTaskbar = false;
                    view.WindowStartupLocation = options.Location;
                }
                
                if (options.Modal)
                {
                    return view.ShowDialog() ?? false;
                }
                view.Show();
                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// Keeps the mutex held after returning; it is released only when the window closes, in
        /// OnNonModalDialogClosed.
        /// </summary>
        private void ShowNonModalDialogImpl(Options options, IAuthDialogCallback callback)
        {
            var authServiceCaller = new AuthenticationServiceCaller();
            // Wraps the callback so a success also sets the shared event that waiting callers
            // read.
            var proxyCallback = callback != null ? new AuthCallbackWithSuccessSignal(callback) : null;
            var dialogViewModel = new ApplicationViewModel(authServiceCaller, false, proxyCallback);

            // Set property on viewmodel instead of passing ctor to avoid affecting versions used by other POs (e.g. Workstation)
            dialogViewModel.AllowAutoValidateReset = options.AllowAutoValidateReset;

            var view = new ApplicationView { DataContext = dialogViewModel };

            if (options.ParentHandle != IntPtr.Zero)
            {
                Log.Debug("OtpResyncAuthDialog|Parent=" + options.ParentHandle.ToString());
                new WindowInteropHelper(view).Owner = options.ParentHandle;
                view.ShowInTaskbar = false;
                view.WindowStartupLocation = options.Location;
            }

            view.Closed += OnNonModalDialogClosed;

            // Show non-modal dialog.
            view.Show();
        }

        /// <summary>
        /// Ends the non-modal dialog's hold on the mutex, and also releases any WaitForDialog frame
        /// still pushed.
        /// </summary>
        private void OnNonModalDialogClosed(object sender, EventArgs e)
        {
            try
            {
                if (sender is Window window)
                {
                    window.Closed -= OnNonModalDialogClosed;
                }
            }
            finally
            {
                // release mutex since we are no longer modal.
                TryReleaseAuthDialogMutex();

                // Unfortunately there's no way to know if the ShowDialog call is actually pending (either because AuthDialog not initialized 
                // or because this is the first call of several) so no choice but to just clear the frame anyway
                if (_authDialogFlush != null)
                {
                    _authDialogFlush.Continue = false;
                }
            }

        }

        [DllImport("user32.dll", EntryPoint = "FindWindow", SetLastError = true)]
        private static extern IntPtr FindWindow(string className, string windowName);

        [DllImport("user32.dll", EntryPoint = "SetForegroundWindow", SetLastError = true)]
        private static extern bool SetForegroundWindow(IntPtr hWnd);

        /// <summary>
        /// Finds a top-level window by exact title, in any process; returns zero when none matches.
        /// </summary>
        private static IntPtr FindWindowByCaption(string windowName)
        {
            var windowHandle = FindWindow(null, windowName); //Not interested in the class name
            return windowHandle;
        }

        #region Public methods

        /// <summary>
        /// Modal entry point run on the calling thread, not through the dispatcher set by
        /// InitializeOnMainThread.
        /// </summary>
        public bool ShowDialog()
        {
            Usage("ShowDialog");

            try
            {
                // WD-18973: Only attempt to contact OTP service if not already doing so
                if (!TryToLockAuthDialogMutex(timeout: 0))
                {
                    Log.Info("Auth dialog already showing (possibly in another process); activating and waiting");

                    // Make the dialog active so the user can reply without digging through window layers
                    if (!ActivateExistingDialog())
                    {
                        Log.Debug("ActivateExistingDialog: existing dialog window not found");
                    }

                    // Returns the other dialog's success, or false if it does not finish within
                    // ten minutes.
                    return WaitForExistingDialogResult(AuthDialogWaitTimeoutMs);
                }

                try
                {
                    // Set event flag CLEAR while dialog is showing; wait will be blocked until dialog closes and authentication state is noted
                    ResetAuthSucceeded();

                    // Acquired mutex; we are the sole auth dialog for this process - continue as normal
                    var result = ShowDialogImpl(Options.ModalDefault);

                    // SetEvent while mutex is live - this way we don't have NƤve WaitHandle owners that block forever if the
                    // owning process has crashed or is killed
                    // https://docs.microsoft.com/en-us/windows/win32/sync/using-mutex-objects
                    if (result)
                    {
                        SignalAuthSucceeded();
                    }

                    return result;
                }
                finally
                {
                    TryReleaseAuthDialogMutex();
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// The parentHandle argument is not passed on; the dialog uses the default modal options.
        /// </summary>
        public bool PromptForProxyCredentials(IntPtr parentHandle)
        {
            Usage("PromptForProxyCredentials");
            return InvokeShowSingletonDialogOnMainThread(Options.ModalDefault, viewModel =>
            {
                viewModel.SetCurrentViewModel(new WebProxyViewModel(default(WebProxyViewModel.PromptForCredentialsOnly)));
            });
        }

        public bool PromptForSocksCredentials(IntPtr parentHandle)
        {
            Usage("PromptForSocksCredentials");

            // The credential window must be created on the UI dispatcher, so nothing is shown
            // before initialization.
            if (_mainThread == null)
            {
                Log.Error("Auth dialog not initialized - call InitializeOnMainThread() from the UI thread to initialize");
                return false;
            }
            var result = false;
            string username = null;
            string password = null;
            // Blocks the calling thread until the credentials window closes on the UI thread.
            _mainThread.Invoke(() =>
              {
                  var window = new OAuthProxyCredentialsWindow(_proxyFailedAttempts);
                  if (parentHandle != IntPtr.Zero)
                  {
                      new WindowInteropHelper(window).Owner = parentHandle;
                  }
                  result = window.ShowDialog() ?? false;

                  if (result)
                  {
                      username = window.ProxyUsername;
                      password = window.ProxyPassword;
                  }
              });

            // Save the credentials and count the attempt; the count goes back to zero when the
            // user cancels.
            if (result)
            {
                new AuthenticationServiceCaller().SaveProxyCrendentials(username, password);
                _proxyFailedAttempts++;
                return true;
            }

            _proxyFailedAttempts = 0;
            return false;
        }

        /// <summary>
        /// Display the dialog using the default options.
        /// </summary>
        public void ShowNonModalDialog(IAuthDialogCallback callback)
        {
            Usage("ShowNonModalDialog");
            
            try
            {
                if (!TryToLockAuthDialogMutex(timeout: 0))
                {
                    Log.Info("Auth dialog already showing (possibly in another process); activating existing dialog and registering callback");

                    // Make the dialog active so the user can reply without digging through window layers
                    if (!ActivateExistingDialog())
                    {
                        Log.Debug("ActivateExistingDialog: existing dialog window not found");
                    }

                    // Waits on a pool thread so the caller returns at once; the callback runs only
                    // if the other dialog succeeded.
                    ThreadPool.QueueUserWorkItem(_ =>
                    {
                        if (!WaitForExistingDialogResult(AuthDialogWaitTimeoutMs))
                        {
                            return;
                        }
                        try
                        {
                            callback?.OnAuthenticated();
                        }
                        catch (Exception ex)
                        {
                            Log.Error("Failed to invoke callback after waiting for existing auth dialog.", ex);
                        }
                    });

                    return;
                }

                // Set event flag CLEAR while dialog is showing; wait will be blocked until dialog closes and authentication state is noted
                ResetAuthSucceeded();

                // Acquired mutex; we are the sole auth dialog for this process - continue as normal
                ShowNonModalDialogImpl(Options.NonModalDefault, callback);
            }
            catch (Exception ex)
            {
                Log.Error("Failed to show non modal dialog.", ex);
                TryReleaseAuthDialogMutex();
            }
        }

        public bool ShowDialogWithOptions(IntPtr parentHandle)
        {
            try
            {
                Usage("ShowDialogWithOptions");

                Log.Debug(DebugLogStatement("ShowDialogWithOptions"));
                return InvokeShowSingletonDialogOnMainThread(Options.ModalDefault);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        #endregion

        #region IDisplayDialog3 implementation

        private static void SignalAuthSucceeded()
        {
            try
            {
                AuthSucceededEvent.Set();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private static void ResetAuthSucceeded()
        {
            try
            {
                AuthSucceededEvent.Reset();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private static bool WasAuthSuccessful()
        {
            try
            {
                return AuthSucceededEvent.WaitOne(0);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        private static EventWaitHandle AuthSucceededEvent => _authSucceededEvent.Value;

        /// <summary>
        /// Sets the shared success event before passing the notice on, so waiters in other
        /// processes see the result.
        /// </summary>
        private class AuthCallbackWithSuccessSignal : IAuthDialogCallback
        {
            private readonly IAuthDialogCallback _inner;

            public AuthCallbackWithSuccessSignal(IAuthDialogCallback inner)
            {
                _inner = inner;
            }

            public void OnAuthenticated()
            {
                SignalAuthSucceeded();
                _inner.OnAuthenticated();
            }
        }

        /// <summary>
        /// Wait up to timeout ms for the dialog is complete
        /// If timeout expires, function returns even if the dialog is not complete
        /// </summary>
        public bool WaitForDialog(int timeout)
        {
            try
            {
                // No dialog holds the mutex, so there is nothing to wait for.
                if (!IsAuthenticationInProgress())
                {
                    return true;
                }

                if (_mainThread == null)
                {
                    Log.Error("Auth dialog not initialized - call InitializeOnMainThread() on main UI thread");
                    return false;
                }


                // workaround: if called from main thread then it's probably being called synchronously (e.g. during window handle activation in PortfolioWindowHost)
                // and we need to allow time for the async Dispatch calls to put up the dialog first (this can happen if silent login is needed)
                if (_hasPendingShowDialogCall && _mainThread.CheckAccess())
                {
                    Log.Debug(DebugLogStatement("WaitForDialog|PushFrame"));
                    _authDialogFlush = new DispatcherFrame();
                    Dispatcher.PushFrame(_authDialogFlush);
                    _authDialogFlush = null;
                }

                Log.Debug(DebugLogStatement("WaitForDialog|WaitForMutex"));
                return WaitForAuthDialogMutex(timeout);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        private static bool _hasPendingShowDialogCall;
        private static DispatcherFrame _authDialogFlush;

        /// <returns>
        /// True if dialog is currently shown, otherwise false
        /// </returns>
        public bool IsAuthenticationInProgress()
        {
            return IsAuthDialogMutexLocked();
        }

        #endregion

        /// <summary>
        /// Assuming IsAuthenticationInProgress() is true, find any active auth dialog window and
        /// make it the active window.
        /// </summary>
        /// <returns>
        /// True on success, False if not found.
        /// </returns>
        public bool ActivateExistingDialog()
        {
            try
            {
                Log.Debug(DebugLogStatement("ActivateExistingDialog"));
                Usage("ActivateExistingDialog");

                // A new view is built only to read its default title, the caption the open dialog
                // window carries.
                var applicationView = new ApplicationView();
                var hWnd = FindWindowByCaption(applicationView.Title);
                // When no window is found the handle is zero and SetForegroundWindow returns
                // false.
                return SetForegroundWindow(hWnd);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        public void SetDefaultParentHandle(IntPtr parentHandle)
        {
            Log.Debug(DebugLogStatement("SetDefaultParentHandle"));
            Usage("SetDefaultParentHandle");
            // Stored for all instances; none of the option presets shown here read it.
            Options.DefaultParentHandle = parentHandle;
        }

        #region Private methods

        /// <summary>
        /// Should only be called once, from the UI thread (same thread will use the dispatcher later).
        /// </summary>
        public void InitializeOnMainThread()
        {
            try
            {
                Log.Debug(DebugLogStatement("InitializeOnMainThread"));

                if (_mainThread != null)
                {
                    Log.Error("Auth dialog already initialized");
                    return;
                }

                // WPF windows need an STA thread, so the dispatcher must come from one.
                if (Thread.CurrentThread.GetApartmentState() != ApartmentState.STA)
                {
                    Log.Error("Attempted to initialize auth dialog on non-STA thread");
                    return;
                }

                // Forces load of the dll even though it will never be referenced again
                // (so we can avoid using static inits)
                var unused = new ThemeableAttribute();

                // No other way to get a dispatcher because it's only supposed to be instantiated once
                // by the framework per appdomain...
                _mainThread = Dispatcher.CurrentDispatcher;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        const string AuthSucceededEventName = "Local\\BelreVo-Authentication-Succeeded-Event";

        private static Dispatcher _mainThread;

        /// <summary>
        /// Per instance: rises with each saved proxy credential and is shown to the next
        /// credentials window.
        /// </summary>
        private int _proxyFailedAttempts;

        #endregion

        private static void Usage(string function)
        {
            try
            {
                var values = new Dictionary<string, string> { { "function", function } };
                Log.Usage(nameof(PelvaRio) + "." + nameof(DisplayDialog), values);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private static string DebugLogStatement(string message)
        {
            try
            {
                // Records thread, apartment and app domain, so log lines show which thread and
                // context made each call.
                return $"AuthDialog|{(message ?? "")} ThreadId={Thread.CurrentThread.ManagedThreadId} " +
                       $"Apartment={Thread.CurrentThread.GetApartmentState()} " +
                       $"AppDomain={AppDomain.CurrentDomain.FriendlyName}";
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return "";
            }
        }

        /// <summary>
        /// Track that the ShowDialog call is actually in queue on the main thread before blocking on the mutex
        /// </summary>
        private bool InvokeShowSingletonDialogOnMainThread(Options options, Action<ApplicationViewModel> setupViewModel = null)
        {
            if (_mainThread == null)
            {
                Log.Error("Auth dialog not initialized - call InitializeOnMainThread() from the UI thread to initialize");
                return false;
            }

            if (!TryToLockAuthDialogMutex(timeout: 0))
            {
                Log.Info("Auth dialog already showing (possibly in another process); activating and waiting");

                // Make the dialog active so the user can reply without digging through window layers
                if (!ActivateExistingDialog())
                {
                    Log.Debug("ActivateExistingDialog: existing dialog window not found");
                }

                return WaitForExistingDialogResult(AuthDialogWaitTimeoutMs);
            }

            try
            {
                // Marks a show in progress so a WaitForDialog call on the UI thread pushes a frame
                // and lets the queued dialog run.
                _hasPendingShowDialogCall = true;

                // Set event flag CLEAR while dialog is showing; wait will be blocked until dialog closes and authentication state is noted
                ResetAuthSucceeded();

                var result = false;
                // Invoke blocks until the dialog closes, so the mutex stays held for the whole
                // time the dialog is shown.
                _mainThread.Invoke(() => result = ShowDialogImpl(options, setupViewModel));

                if (result)
                {
                    SignalAuthSucceeded();
                }

                return result;
            }
            finally
            {
                // Cleared before the release so no new frame is pushed after the dialog is gone.
                _hasPendingShowDialogCall = false;
                TryReleaseAuthDialogMutex();

                // Unfortunately there's no way to know if the ShowDialog call is actually pending (either because AuthDialog not initialized 
                // or because this is the first call of several) so no choice but to just clear the frame anyway
                if (_authDialogFlush != null)
                {
                    _authDialogFlush.Continue = false;
                }
            }
        }
    }
}
