using System;
using System.ComponentModel;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// The host-facing model requires that pane client implementations implement this interface
    /// so we can display them in the pane, and communicate status. Ideally, we would use an interface
    /// type definition here instead of a class type, but the binding engine must know what
    /// derived class it has, so it can provide the correct event interface (default) implementation.
    /// </summary>
    public class HostableControl : System.Windows.Controls.UserControl, IDisposable
    {
        /// <summary>
        /// Each flag raises its change hook only when the value really changes, so setting the same
        /// value twice notifies once.
        /// </summary>
        private bool   _paneActive;
        private bool   _paneEverSelected;
        private bool   _paneSelected;
        private bool   disposed;
        /// <summary>
        /// Panes start visible and enabled; a derived pane that hides or disables itself has to set
        /// these after construction.
        /// </summary>
        private bool   _paneVisible  = true;
        private bool   _paneEnabled  = true;

        public HostableControl()
        {
            // This control doesn't handle any focus events, so we want it to be out of the focus path.
            Focusable = false;
        }

        /// <summary>
        /// Whether or not a pane tab should be displayed
        /// </summary>
        public virtual bool PaneVisible
        {
            get { return _paneVisible; }
            set
            {
                if ( _paneVisible != value )
                {
                    _paneVisible = value;
                    OnPaneVisibleChanged();
                }
            }
        }

        /// <summary>
        /// Whether or not this pane is currently the selected one
        /// </summary>
        public bool PaneActive
        {
            get { return _paneActive; }
            set
            {
                if ( _paneActive != value )
                {
                    _paneActive = value;
                    OnPaneActiveChanged();
                }
            }
        }

        /// <summary>
        /// Whether or not this is the selected, fully loaded pane in the task pane host. 
        /// Used to determine whether all panes are loaded, and reload button is needed in homepage.
        /// </summary>
        public bool PaneSelected
        {
            get { return _paneSelected; }
            set
            {
                if ( _paneSelected != value )
                {
                    _paneSelected = value;

                    // The first-selected hook runs once per instance and before the general
                    // selected-changed hook, so handlers for the selected change can rely on
                    // first-time setup already done.
                    if ( _paneSelected && ! _paneEverSelected )
                    {
                        // Set before the hook runs, so a re-entrant set of PaneSelected from
                        // inside OnPaneFirstSelected cannot fire it again.
                        _paneEverSelected = true;
                        OnPaneFirstSelected();
                    }

                    OnPaneSelectedChanged();
                }
            }
        }

        /// <summary>
        /// Whether or not this pane has ever been the selected one
        /// </summary>
        public bool IsPaneEverSelected
        {
            get { return _paneEverSelected; }
        }

        /// <summary>
        /// Whether or not this pane is enabled.
        /// This setting refers to whether or not a specific pane is appropriate in the given context.
        /// Return false when a doc has hyperlinks in it, for example, 
        /// and the summary data pane, Summary Changes and Hyperlink Misuse aren't available
        /// </summary>
        public bool PaneEnabled
        {
            get { return _paneEnabled; }
            set
            {
                if ( _paneEnabled != value )
                {
                    _paneEnabled = value;
                    OnPaneEnabledChanged();
                }
            }
        }

        /// <summary>
        /// Implement this if you care about visibility change events
        /// </summary>
        public virtual void OnPaneVisibleChanged()
        {
            TPLogger.Debug("Pane visibility changed for " + this.ID + " to " + _paneVisible);
        }

        /// <summary>
        /// Implement this if you care about active change events (which are fired when the tab is clicked)
        /// </summary>
        public virtual void OnPaneActiveChanged()
        {
            TPLogger.Debug("Pane active changed for " + this.ID + " to " + _paneActive);
            
            // Only activation is logged as a sidebar event; deactivation goes to the debug log
            // alone.
            if ( PaneActive)
            {
                TPLogger.LogSidebarEvent( ID + "TabActivated");
            }
        }

        /// <summary>
        /// Implement this if you care about pane selected state (which is set once the pane is fully initialized).
        /// </summary>
        public virtual void OnPaneSelectedChanged()
        {
            TPLogger.Debug("Pane selected changed for " + this.ID + " to " + _paneSelected);
        }

        /// <summary>
        /// Implement this if you care about enabled change events
        /// </summary>
        public virtual void OnPaneEnabledChanged()
        {
            TPLogger.Debug("Pane enabled changed for " + this.ID + " to " + _paneEnabled);
        }

        /// <summary>
        /// Implement this if you need to get custom initialization events
        /// </summary>
        public virtual void PaneStartup()
        {
            TPLogger.Debug(this.ID + " startup");
        }

        /// <summary>
        /// Implement this if you need to get notified when this pane control is activated
        /// for the first time ever.
        /// </summary>
        public virtual void OnPaneFirstSelected()
        {
            TPLogger.Debug(this.ID + " selected for the first time");
        }

        /// <summary>
        /// Implement this if you care about the top container being moved. This notification will be sent to you via
        /// the TaskPaneTopWindow message passed to onTimerProc, and is meant to be able to adhere to Microsoft's "Coding
        /// Conventions for Air Space" (which requires a timer to check for changes since they don't provide an easy way
        /// to hook these events.
        /// </summary>
        public virtual void OnPaneTopContainerMoved()
        {
        }

        /// <summary>
        /// Returns a string that identifies the built-in client using window. 
        /// </summary>
        public virtual string ID
        {
            // Derived panes are expected to override this; the value is used in every log line and
            // as the prefix of logged sidebar events.
            get { return "HostableControl"; }
        }

        /// <summary>
        /// Indicates how the host should label this client
        /// </summary>
        public virtual string DisplayName
        {
            // Falls back to ID, so a pane that overrides neither shows its identifier as its
            // label.
            get { return this.ID; }
        }

        /// <summary>
        /// Indicates how the host should find the status control for this client
        /// </summary>
        public virtual System.Windows.Controls.Control StatusControl
        {
            get { return null; }
        }

#region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            // The finalizer would only repeat the guarded logging, so it is suppressed once
            // disposal has run.
            GC.SuppressFinalize(this);
        }        

        /// <summary>
        /// Holds no resources itself; the flag makes a second call, including the finalizer after
        /// an explicit Dispose, a no-op here.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                TPLogger.Debug("Disposing " + this.ID);

                this.disposed = true;
            }
        }

        ~HostableControl()
        {
            Dispose(false);
        }

#endregion
    }
}
