/*
 * Routes global keyboard-hook key presses to the hotkey commands of one window's view model. The
 * constructor subscribes to the shared GlobalKeyboardController KeyDown event and Dispose
 * unsubscribes. The handler ignores a key unless this view model's window is the active window and
 * no earlier subscriber has marked the event handled. Otherwise it asks the hotkey collection
 * whether it can run the key, queues the command on the main dispatcher and flags the event as
 * handled.
 */
using System;
using System.Windows.Threading;
using EvtaTra.Utilities;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.KeyHandlers
{
    public class GlobalKeyHandler : IDisposable
    {
        public GlobalKeyHandler(SdmWindowViewModel sdmWindowViewModel)
        {
            _sdmWindowViewModel = sdmWindowViewModel;
            // The singleton's event holds a reference to this instance, so it keeps receiving keys
            // until Dispose removes the handler.
            GlobalKeyboardController.Instance.KeyDown += InstanceOnKeyDown;
        }

        public void Dispose()
        {
            GlobalKeyboardController.Instance.KeyDown -= InstanceOnKeyDown;
        }

        private void InstanceOnKeyDown(object sender, KeyboardHookEventArgs keyboardHookEventArgs)
        {
            try
            {
                // The below line basically check if this window is activated. 
                // Only the activated window can respond to key actions. 
                // On GlobalKeyboardController instance, we have already activation checking so this might be useless. 
                // But because there are multiple instance per windows, we might wanna filter out the one that doesn't have foucs.
                if (!ReferenceEquals(AppEnvironment.Instance.GetWindowFromViewModel(_sdmWindowViewModel), AppEnvironment.Instance.ActiveWindow))
                {
                    AppEnvironment.LogKeyboardDebuggingMessage("Window ref check failed. Not handling the key.");
                    return;
                }

                // Several handlers share the same event, so the Handled flag set by one of them
                // makes every later one skip the key.
                if (keyboardHookEventArgs.Handled)
                {
                    AppEnvironment.LogKeyboardDebuggingMessage("EventArgs already handled. Not handling the key.");
                    return;
                }
                HandleKeyDownImpl(keyboardHookEventArgs);
            }
            catch (Exception e)
            {
                // Failures are logged as warnings and swallowed, so an exception never propagates
                // back into the keyboard controller's event raise.
                Logger.LogWarning("Failed to handle KeyDown from GlobalKeyHandler", e);
                return;
            }
        }

        private void HandleKeyDownImpl(KeyboardHookEventArgs e)
        {
            try
            {
                if (_sdmWindowViewModel.HotkeyCommandCollection.CanExecuteHotkey(e.KeyDown))
                {
                    AppEnvironment.LogKeyboardDebuggingMessage("HotkeyCommandCollection is handling the key down event.");
                    // The command runs later on the main dispatcher at background priority, after
                    // this method has returned, so its exceptions are caught inside the lambda
                    // rather than by the surrounding try.
                    SDMUtilities.Utilities.AppEnvironment.BeginInvokeOnMainDispatcher(() =>
                    {
                        try
                        {
                            _sdmWindowViewModel.HotkeyCommandCollection.Execute(e.KeyDown);
                        }
                        catch (Exception exception)
                        {
                            Logger.LogError("Failed to handle key stroke: " + e, exception);
                        }
                    }, DispatcherPriority.Background);

                    // Handled is set once the command is queued, before it has run, so a command
                    // that later fails still counts as handled for other subscribers.
                    e.Handled = true;
                }
            }
            catch (Exception exception)
            {
                Logger.LogError("Failed to handle key stroke: " + e, exception);
            }
        }

        private readonly SdmWindowViewModel _sdmWindowViewModel;
    }
}
