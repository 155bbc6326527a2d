using System;
using System.ComponentModel;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Derived from the BackgroundWorker to validate that the current context for this
    /// thread is different from UI (MainThread) sync context
    /// </summary>
    public class ContextCheckingBackgroundWorker : BackgroundWorker
    {
        #region Construction
        public ContextCheckingBackgroundWorker()
        {
            // Validation runs on the thread that constructs the worker. A failure is logged and
            // the worker is still created.
            try
            {
                // Ensure the context isn't inherited from the current thread
                ThreadUtils.ValidateCurrentSynchronizationContext();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion
    }
}
