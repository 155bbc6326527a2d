/*
 * Shows a form as a modal-looking dialog on its own STA thread, so the thread that asked for it
 * keeps running, and disables a set of native windows while the form is open.
 * ShowNonBlockingModalForm captures the caller's Dispatcher and starts a new thread. That thread
 * creates the form and initializes it through IInitializable with that dispatcher, then shows it,
 * disables the windows and runs a Dispatcher loop. When the form closes, the windows are enabled
 * again, the parent is brought forward and the close action runs on the host dispatcher through
 * InvokeInHostContext. The form thread's dispatcher loop is then shut down. The private fields
 * carry this state from show to close.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System;
    using System.Collections.Generic;
    using System.Threading;
    using System.Windows.Forms;
    using System.Windows.Threading;
    using BrataRex;
    using EvtaTra.Utilities;
    using EvtaTra.Utilities.ExtensionMethods;

    public class CompatibleForm : TrackedForm
    {
        /// <summary>
        /// Set only by InitializeMembersAndInitializableActions; while it is false,
        /// InvokeInHostContext runs actions directly on the calling thread.
        /// </summary>
        private bool _isNonBlockingDialog;
        /// <summary>
        /// Windows disabled while the dialog is open; once set by GetWindowsToBlockList it always
        /// contains the parent window.
        /// </summary>
        private IEnumerable<IntPtr> _windowsToBlock;
        /// <summary>
        /// Guards ShowNonBlockingDialog against a second call on the same form; nothing in this
        /// class resets it.
        /// </summary>
        private bool _isNonBlockingShown;
        /// <summary>
        /// Dispatcher of the thread that called ShowNonBlockingModalForm; InvokeInHostContext sends
        /// work to it.
        /// </summary>
        private Dispatcher _hostDispatcher;
        /// <summary>
        /// Passed to InvokeInHostContext when the form closes; a null value makes that call return
        /// without doing anything.
        /// </summary>
        private Action _actionAtFormClose;
        private IntPtr _parentWindow;
        /// <summary>
        /// Records whether the block list is currently disabled, so InvokeInHostContext can enable
        /// the windows around a host call and then restore the earlier state.
        /// </summary>
        private bool _areWindowsBlocked;

        public CompatibleForm()
        {
        }

        /// <summary>
        /// Returns as soon as the thread has started and does not wait for the form to close.
        /// Errors raised on the form thread are logged there and never reach the caller.
        /// </summary>
        public static void ShowNonBlockingModalForm<T>(IntPtr parentWindow, object[] formInitializationParameters, IEnumerable<IntPtr> windowsToBlock = null, Action operationAtFormClose = null)
            where T : CompatibleForm, IInitializable, new()
        {
            try
            {
                // Captured here, on the calling thread, because Dispatcher.CurrentDispatcher
                // inside the new thread would return that thread's own dispatcher.
                Dispatcher hostDispatcher = Dispatcher.CurrentDispatcher;
                Thread formThread = new Thread(() =>
                {
                    try
                    {
                        ShowNonBlockingModalFormDelegate<T>(parentWindow, formInitializationParameters, hostDispatcher, windowsToBlock, operationAtFormClose);
                    }
                    catch (Exception exc)
                    {
                        Logger.LogError("Failed to execute show non-blocking modal form delegate", exc);
                    }
                });
                // Windows Forms and WPF UI need a single-threaded apartment, and this must be set
                // before Start.
                formThread.SetApartmentState(ApartmentState.STA);
                formThread.Start();
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
        }

        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            UIExtensions.SetDefaultBelreVoIcon(this);
        }

        /// <summary>
        /// Null actions are ignored, and exceptions raised inside are logged instead of being
        /// passed to the caller.
        /// </summary>
        protected void InvokeInHostContext(Action action)
        {
            try
            {
                if (action == null)
                {
                    return;
                }

                // A form shown the ordinary way has no separate host thread, so the action runs
                // synchronously right here.
                if (!_isNonBlockingDialog)
                {
                    TypeExtensions.SafeInvoke(action);
                    return;
                }

                if (_hostDispatcher != null)
                {
                    // The windows are enabled for the duration of the host call and disabled again
                    // only if they were disabled on entry. On the close path they are already
                    // enabled, so they stay enabled.
                    bool wereWindowsBlocked = _areWindowsBlocked;
                    if (_areWindowsBlocked)
                    {
                        UnblockAllWindowsToBlock();
                    }

                    TypeExtensions.SafeInvoke(_hostDispatcher, action);

                    if (wereWindowsBlocked)
                    {
                        BlockAllWindowsToBlock();
                    }
                }
                else
                {
                    Logger.LogError("Tried to perform an action in host dispatcher in a Non-Blocking Modal form when the host dispatcher is null.", (Exception)null);
                }
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
        }

        /// <summary>
        /// Runs on the form thread. Dispatcher.Run starts only if both initialization and show
        /// succeed. It pumps messages on this thread until
        /// UnhookCloseEventAndDispatcherInvokeShutdown asks for shutdown, and then the thread ends.
        /// If either step fails, the thread ends at once.
        /// </summary>
        private static void ShowNonBlockingModalFormDelegate<T>(IntPtr parentWindow, object[] formInitializationParameters, Dispatcher hostDispatcher, IEnumerable<IntPtr> windowsToBlock = null, Action operationAtFormClose = null)
            where T : CompatibleForm, IInitializable, new()
        {
            try
            {
                T form = new T();
                if (form.InitializeMembersAndInitializableActions(formInitializationParameters, hostDispatcher) &&
                    form.ShowNonBlockingDialog(parentWindow, windowsToBlock, operationAtFormClose))
                {
                    Dispatcher.Run();
                }
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
        }

        /// <summary>
        /// Builds a new list, so the caller's sequence is left unmodified, and adds the parent only
        /// once. Example: {A, B} with parent P gives {A, B, P}; {A, P} with parent P stays {A, P};
        /// null gives {P}. A zero parent handle is added like any other.
        /// </summary>
        private static IEnumerable<IntPtr> GetWindowsToBlockList(IntPtr parentWindow, IEnumerable<IntPtr> windowsToBlock)
        {
            if (windowsToBlock == null)
            {
                return new List<IntPtr> { parentWindow };
            }

            List<IntPtr> windows = new List<IntPtr>();
            windows.AddRange(windowsToBlock);
            if (!windows.Contains(parentWindow))
            {
                windows.Add(parentWindow);
            }

            return windows;
        }

        private bool InitializeMembersAndInitializableActions(object[] formInitializationParameters, Dispatcher hostDispatcher)
        {
            bool initialized = false;
            try
            {
                // Both fields are set before Init runs, so an Init implementation that calls
                // InvokeInHostContext is already routed to the host dispatcher.
                _hostDispatcher = hostDispatcher;
                _isNonBlockingDialog = true;
                if (!((IInitializable)this).Init(formInitializationParameters))
                {
                    Logger.LogError("Failed to initialize the form in non-blocking, modal context.", (Exception)null);
                    return false;
                }

                initialized = true;
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }

            return initialized;
        }

        /// <summary>
        /// Returns false on a second call for the same form, or when any step throws; in the second
        /// case the state set before the failure stays set.
        /// </summary>
        private bool ShowNonBlockingDialog(IntPtr parentWindow, IEnumerable<IntPtr> windowsToBlock = null, Action operationAtFormClose = null)
        {
            bool shown = false;
            try
            {
                if (_isNonBlockingShown)
                {
                    Logger.LogWarning("Trying to call ShowNonBlockingDialog while the form is already shown.The request will not be executed.");
                    return false;
                }

                _actionAtFormClose = operationAtFormClose;
                _isNonBlockingShown = true;
                _windowsToBlock = GetWindowsToBlockList(parentWindow, windowsToBlock);
                _parentWindow = parentWindow;
                // Hooked before Show, so the close handler is in place for the whole time the form
                // is visible.
                FormClosed += OnNonBlockingFormClosed;
                base.Show();
                BlockAllWindowsToBlock();
                // KeyPreview makes the form receive KeyDown before the focused control does, so
                // Escape reaches CompatibleForm_KeyDown wherever focus is.
                KeyPreview = true;
                this.KeyDown += CompatibleForm_KeyDown;
                UIExtensions.SetOwner(this, parentWindow);
                shown = true;
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }

            return shown;
        }

        private void CompatibleForm_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Escape clicks the form's CancelButton; when no CancelButton is set, nothing
                // happens.
                if (CancelButton != null && e.KeyCode == Keys.Escape)
                {
                    CancelButton.PerformClick();
                }
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
        }

        private void OnNonBlockingFormClosed(object sender, EventArgs eventArgs)
        {
            try
            {
                UnblockAllWindowsToBlock();
                // A zero handle means no parent was given, so no window is brought forward.
                if (_parentWindow != IntPtr.Zero)
                {
                    DMUtilities.Win.SetForegroundWindow(_parentWindow);
                }

                // Runs after the windows are enabled, so InvokeInHostContext sees them as
                // unblocked and leaves them enabled.
                InvokeInHostContext(_actionAtFormClose);
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
            finally
            {
                // Placed in finally, so the form thread's dispatcher loop is stopped even if
                // enabling the windows or the close action throws.
                UnhookCloseEventAndDispatcherInvokeShutdown();
            }
        }

        private void UnhookCloseEventAndDispatcherInvokeShutdown()
        {
            try
            {
                FormClosed -= OnNonBlockingFormClosed;
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }

            try
            {
                // The handler runs on the form thread, so CurrentDispatcher here is the loop
                // started by Dispatcher.Run in ShowNonBlockingModalFormDelegate, and this ends it.
                Dispatcher.CurrentDispatcher.BeginInvokeShutdown(DispatcherPriority.Normal);
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
        }

        private void BlockAllWindowsToBlock()
        {
            if (_windowsToBlock == null)
            {
                return;
            }

            // Each window is handled on its own, so one failing handle doesn't stop the others;
            // the flag is set to true even if some of them failed.
            foreach (IntPtr window in _windowsToBlock)
            {
                try
                {
                    UIExtensions.DisableWindow(window);
                }
                catch (Exception exc)
                {
                    Logger.LogError("Failed to disable window", exc);
                }
            }

            _areWindowsBlocked = true;
        }

        /// <summary>
        /// Mirrors BlockAllWindowsToBlock: each failure is logged separately and the flag is
        /// cleared afterwards.
        /// </summary>
        private void UnblockAllWindowsToBlock()
        {
            if (_windowsToBlock == null)
            {
                return;
            }

            foreach (IntPtr window in _windowsToBlock)
            {
                try
                {
                    UIExtensions.EnableWindow(window);
                }
                catch (Exception exc)
                {
                    Logger.LogError("Failed to enable window", exc);
                }
            }

            _areWindowsBlocked = false;
        }
    }
}
