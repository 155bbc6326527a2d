using System;
using System.Threading;
using System.Text;
using System.Threading.Tasks;
using BelreVo.Platform.ApplicationInterface.Scripting;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Holds each script export back until the page has finished navigating, then runs it on the
    /// caller's synchronization context.
    /// </summary>
    public class ScriptBuilderDelegateImpl : ScriptBuilderDelegate
    {
        delegate void ScriptActionDelegate(ScriptBuilderInfo scriptInfo);

        /// <summary>
        /// Starts false, so an action requested before any navigation notice waits for one.
        /// </summary>
        private bool isDoneLoading;
        private readonly TimeSpan timeout;
        private readonly ScriptBuilderHandler scriptBuilderHandler;
        private object thisLock = new Object();

        public ScriptBuilderDelegateImpl(TimeSpan timeout, ScriptBuilderHandler handler)
        {
            this.timeout = timeout;
            this.scriptBuilderHandler = handler;
        }

        public void OnNavStateChanged(bool navStateChanged)
        {
            lock (this.thisLock)
            {
                //navState will be true when we start loading the next InformationalPage and we want to wait until it's o be false to move forward
                this.isDoneLoading = !navStateChanged;
                if (this.isDoneLoading)
                {
                    Monitor.PulseAll(this.thisLock);
                }
            }
        }

        public Task ExecuteScriptPDFAction(ScriptBuilderInfo scriptInfo)
        {
            return this.ExecuteScriptAction(this.scriptBuilderHandler.ExecuteScriptPDFAction, scriptInfo);
        }

        public Task ExecuteScriptPrintAction(ScriptBuilderInfo scriptInfo)
        {
            return this.ExecuteScriptAction(this.scriptBuilderHandler.ExecuteScriptPrintAction, scriptInfo);
        }

        public Task ExecuteScriptSpreadSheetAction(ScriptBuilderInfo scriptInfo)
        {
            return this.ExecuteScriptAction(this.scriptBuilderHandler.ExecuteScriptSpreadSheetAction, scriptInfo);
        }

        public Task ExecuteScriptDocumentAction(ScriptBuilderInfo scriptInfo)
        {
            return this.ExecuteScriptAction(this.scriptBuilderHandler.ExecuteScriptDocumentAction, scriptInfo);
        }

        private Task ExecuteScriptAction(ScriptActionDelegate scriptDelegate, ScriptBuilderInfo scriptInfo)
        {
            // The continuation runs whether the wait succeeded or failed; the helper inspects the
            // outcome. FromCurrentSynchronizationContext requires a context on the calling thread.
            return this.WaitUntilDoneLoading().ContinueWith((waitResult) => {
                this.ExecuteScriptActionHelper(waitResult, scriptDelegate, scriptInfo);

            }, TaskScheduler.FromCurrentSynchronizationContext());
        }

        /// <summary>
        /// Blocks a pool thread, not the caller, for up to the configured timeout.
        /// </summary>
        private Task WaitUntilDoneLoading()
        {
            return Task.Factory.StartNew(() => {
                lock (this.thisLock)
                {
                    //if we're still loading, then wait until navStateChanged is called
                    if (!this.isDoneLoading)
                    {
                        // Wait releases the lock while blocked, which lets OnNavStateChanged take
                        // it and pulse.
                        if (!Monitor.Wait(this.thisLock, this.timeout))
                        {
                            //if we get no pulses and timeout, throw an exception
                            throw new ScriptBuilderDelegateException("Script Action Timed Out");
                        }
                    }
                }
            });
        }

        private void ExecuteScriptActionHelper(Task taskResult, ScriptActionDelegate scriptDelegate, ScriptBuilderInfo scriptInfo)
        {
            // Checked instead of awaiting so a timeout reaches the script callback as an error
            // result rather than faulting the returned task.
            if (taskResult.Exception == null)
            {
                //we've successfully loaded the page, so we can run the script action
                scriptDelegate(scriptInfo);
            }
            else
            {
                //WaitUntilDoneLoading has thrown an exception, so we want to send it back through the scriptCallback
                StringBuilder errorMessage = new StringBuilder();
                // Messages are joined with no separator.
                foreach (Exception ex in taskResult.Exception.InnerExceptions)
                {
                    errorMessage.Append(ex.Message);
                }

                scriptInfo.ScriptCallback(ScriptResult.Error(errorMessage.ToString()));
            }
        }
    }
}
