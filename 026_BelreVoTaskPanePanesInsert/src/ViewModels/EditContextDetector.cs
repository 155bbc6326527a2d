/*
 * Registers with a ContextManagerBase as a context handler and turns both connection-status
 * callbacks and selection-change callbacks into one ContextChanged event. Subscribers receive the
 * original event args and tell the cases apart by their type. Register must be called for any
 * callback to arrive, and Unregister with the same manager stops them.
 */
namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    using BelreVo.TaskPane.FuelService;
    using BelreVo.TaskPane.Lib;
    using BelreVo.Utilities.Office;
    using System;

    /// <summary>The controller classes used in Chart, Formula, &amp; Screen detail editing.</summary>
    public class EditContextDetector :
        IContextChangedHandler,
        IContextConnectionChangedHandler
    {
        #region Public Events

        public event EventHandler ContextChanged;

        #endregion

        #region Methods

        /// <summary>
        /// Exceptions thrown by a subscriber are logged here instead of propagating back into the
        /// context manager. Subscribers after the failing one in the invocation list are not called
        /// for that event.
        /// </summary>
        protected void TriggerChange(EventArgs e)
        {
            try
            {
                this.ContextChanged?.Invoke(this, e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void Register(ContextManagerBase contextManager)
        {
            contextManager.RegisterContextHandler(this);
        }

        public void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }

        public void HandleConnectionStatusChanged(
            ContextManagerBase            contextManager,
            ConnectionStatusChangedEventArgs e)
        {
            // The ConnectionStatusChangedEventArgs is passed through unchanged so listeners can
            // detect it by type.
            this.TriggerChange(e);
        }

        public void HandleContextChanged(
            ContextManagerBase      contextManager,
            SelectionChangedEventArgs e)
        {
            this.TriggerChange(e);
        }
        #endregion
    }
}
