using System;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Detail
{
    /// <summary>
    /// DelayedLoadRegionManagerControl is a RegionManagerControl that creates a Detail
    /// control the first time the Context changes (or any other couple of conditions take place such as the ordering of the handlers). This
    /// speeds client startup so that everything is not loaded on panel start
    /// </summary>
    public class DelayedLoadRegionManagerControl : RegionManagerControlBase, IContextChangedHandler, IContextHandler, IContextCoiEventHandler,
        IContextConnectionChangedHandler
    {
        /// <summary>
        /// Creates the real detail control on demand; ShouldLoad decides when, and the loader is
        /// never replaced.
        /// </summary>
        private readonly IDetailControlLoader _controlGenerator;
        /// <summary>
        /// Stays null until the loader agrees to load; once set it is never cleared, so creation
        /// happens at most once.
        /// </summary>
        private RegionManagerControlBase _baseControl;


        public DelayedLoadRegionManagerControl(IDetailControlLoader baseControlGenerator)
        {
            _controlGenerator = baseControlGenerator;
        }

        /// <summary>
        /// Creates the control using the control generator if the generated control hasn't been created yet
        /// </summary>
        /// <param name="contextManager"></param>
        private void CreateRegionControlIfNeeded(ContextManagerBase contextManager)
        {
            try
            {
                // Return if the control is already created
                if (_baseControl != null) return;

                // When ShouldLoad is false nothing is created and the incoming event is dropped,
                // so a later event must retry.
                if (_controlGenerator.ShouldLoad(contextManager))
                {
                    // Subscriptions follow creation so the new control's LoadToRegion and
                    // UnloadFromRegion reach this wrapper's own region events.
                    _baseControl = _controlGenerator.CreateDetailControl();

                    // Setup the baseControl
                    AddChild(_baseControl);
                    // The inner control's load request is re-raised through this wrapper, since
                    // the RegionManager subscribed to the wrapper, not the inner control.
                    _baseControl.LoadToRegion += OnLoadToRegion;
                    _baseControl.UnloadFromRegion += OnUnloadFromRegion;
                }
            }
            catch (Exception stex)
            {
                // A failed creation leaves _baseControl null, so the next context event tries
                // again.
                TPLogger.Error(stex);
            }
        }

        #region Private Methods

        /// <summary>
        /// Handler for the _baseControl LoadToRegion event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnLoadToRegion(object sender, EventArgs e)
        {
            try
            {
                // Raises this wrapper's LoadToRegion so the RegionManager makes the wrapper
                // visible.
                LoadControl();
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
        }

        /// <summary>
        /// Handler for the _baseControl UnloadFromRegion event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnUnloadFromRegion(object sender, EventArgs e)
        {
            try
            {
                // Raises this wrapper's UnloadFromRegion so the RegionManager collapses the
                // wrapper.
                UnloadControl();
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
        }

        #endregion Private Methods

        #region IContextChangedHandler Implementation

        /// <summary>
        /// IContextConnectionChangedHandler implementation 
        /// </summary>
        public void HandleConnectionStatusChanged(ContextManagerBase contextManager, ConnectionStatusChangedEventArgs e)
        {
            // Errors are logged and not rethrown, so one failing section cannot stop the context
            // manager reaching the other handlers.
            try
            {
                // Create the control (if can, will check to decide)
                CreateRegionControlIfNeeded(contextManager);

                // Pass Connection Event to adorned control
                if (_baseControl != null && _baseControl is IContextConnectionChangedHandler)
                {
                    ((IContextConnectionChangedHandler) _baseControl).HandleConnectionStatusChanged(contextManager, e);
                }
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
        }
        
        /// <summary>
        /// Implementation of IContextCoiEventHandler
        /// Creates the control if needed and passes the event on to it
        /// </summary>
        /// <param name="contextManager"></param>
        /// <param name="e"></param>
        public void HandleCoiEventFired(ContextManagerBase contextManager, UnhandledActionIDEventArgs e)
        {
            try
            {
                // Creation is attempted on every event type, so whichever event arrives first may
                // trigger the load.
                CreateRegionControlIfNeeded(contextManager);

                // Events are forwarded only to the interfaces the inner control actually
                // implements; others are ignored.
                if (_baseControl != null && _baseControl is IContextCoiEventHandler)
                {
                    ((IContextCoiEventHandler) _baseControl).HandleCoiEventFired(contextManager, e);
                }
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
        }

        /// <summary>
        /// Handles active Office Context Change and updates control from Context
        /// </summary>
        /// <param name="contextManager"></param>
        /// <param name="e"></param>
        public void HandleContextChanged(ContextManagerBase contextManager,
            SelectionChangedEventArgs e)
        {
            try
            {
                // Control generation may depend on the actual query sent, rather than returned. Check it first
                CreateRegionControlIfNeeded(contextManager);

                // Creation must come before forwarding so the very event that causes the load also
                // reaches the new control.
                if (_baseControl != null && _baseControl is IContextChangedHandler)
                {
                    ((IContextChangedHandler) _baseControl).HandleContextChanged(contextManager, e);
                }
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
        }

        #region IContextHandler Implementation

        /// <summary>
        /// Register for XL context changed events
        /// </summary>
        /// <param name="contextManager"></param>
        public virtual void Register(ContextManagerBase contextManager)
        {
            // Registers the wrapper itself, not the inner control, so events arrive even before
            // the inner control exists.
            contextManager.RegisterContextHandler(this);
        }

        /// <summary>
        /// Unregister for XL context changed events
        /// </summary>
        public virtual void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }
        #endregion

        #endregion
    }
}
