/*
 * Closes the remote window for the primitive dialog.closeDialog, running the close through a
 * dispatcher and reporting the outcome through a task instead of an exception. Both failure paths,
 * a throwing Close inside the callback and a throwing dispatcher call, end in a logged error and a
 * false result.
 */
using System;
using System.Threading.Tasks;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Dialog
{
    public class CloseDialogPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IOiRemoteWindow _window;
        private readonly IDispatcher _dispatcher;

        internal CloseDialogPrimitiveHandler(IOiRemoteWindow window, IDispatcher dispatcher)
        {
            _window = window ?? throw new ArgumentNullException(nameof(window));
            _dispatcher = dispatcher ?? throw new ArgumentNullException(nameof(dispatcher));
        }

        public string Name
        {
            get { return "dialog.closeDialog"; }
        }

        /// <summary>
        /// Closes the dialog window on the UI thread. The returned task reports whether the close succeeded.
        /// </summary>
        public Task<bool> InvokeAsync()
        {
            // The completion source lets a result set inside the dispatcher callback surface as
            // the returned task, which completes once the callback or the outer catch sets a
            // result.
            TaskCompletionSource<bool> returnTask = new TaskCompletionSource<bool>();

            try
            {
                OfficeLogger.Debug($"InvokeAsync: Handler '{Name}' called.");

                // Marshal to UI thread before closing the window
                this._dispatcher.Invoke(() =>
                {
                    OfficeLogger.Debug("InvokeAsync: Entered dispatcher.Invoke callback.");

                    try
                    {
                        OfficeLogger.Debug("InvokeAsync: About to call _window.Close()");
                        this._window.Close();
                        OfficeLogger.Debug("InvokeAsync: _window.Close() succeeded");
                        returnTask.SetResult(true);
                    }
                    catch (Exception ex)
                    {
                        Log.Error("InvokeAsync: Exception during _window.Close()", ex);
                        returnTask.SetResult(false);
                    }
                });
            }
            catch (Exception ex)
            {
                Log.Error($"InvokeAsync: Exception in handler '{Name}'", ex);
                // TrySetResult is used because the callback may already have set a result before
                // the dispatcher call threw, and a second SetResult would throw.
                returnTask.TrySetResult(false);
            }

            return returnTask.Task;
        }
    }
}
