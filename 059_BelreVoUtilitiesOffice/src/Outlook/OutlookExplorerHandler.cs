using System;
using System.Linq;

namespace BelreVo.Utilities.Office.Outlook
{
    using Outlook = Microsoft.Office.Interop.Outlook;

    public class OutlookExplorerActivatedArgs : EventArgs
    {
        public IntPtr ExplorerHandle { get; private set; }

        public OutlookExplorerActivatedArgs(IntPtr handle)
        {
            ExplorerHandle = handle;
        }
    }

    public class OutlookExplorerClosedArgs : EventArgs
    {
        public IntPtr ExplorerHandle { get; private set; }

        public OutlookExplorerClosedArgs(IntPtr handle)
        {
            ExplorerHandle = handle;
        }
    }

    public class OutlookExplorerSelectionChangedArgs : EventArgs
    {
        public IntPtr ExplorerHandle { get; private set; }

        public OutlookExplorerSelectionChangedArgs(IntPtr handle)
        {
            ExplorerHandle = handle;
        }
    }

    /// <summary>
    /// Helper class to publish and propagate the events from Outlook.Explorer instance
    /// </summary>
    internal partial class OutlookExplorerHandler : IDisposable
    {
        #region Private Enum
        /// <summary>
        /// Tracks which one-shot events have already been raised for this explorer.
        /// </summary>
        [Flags]
        private enum EventFired
        {
            Activation = 1,
            Close = 2
        }

        #endregion

        #region Private Members
        private OutlookExplorerHandler.EventFired _eventFired;

        #endregion

        #region Public Event
        /// <summary>
        /// Callbacks to be called when the handle window of an Outlook.Explorer is closed
        /// </summary>
        public event OutlookExplorerClosedEventHandler? Closed;

        /// <summary>
        /// Callbacks to be called when the Outlook.Explorer is activated
        /// </summary>
        public event EventHandler<EventArgs>? SubjectActivated;

        /// <summary>
        /// Events to be called when the Outlook.Explorer is closed
        /// </summary>
        public event EventHandler<EventArgs>? SubjectClose;

        /// <summary>
        /// Events to be called when the Outlook.Explorer selection is changed
        /// </summary>
        public event EventHandler<EventArgs>? SubjectSelectionChanged;
        #endregion

        #region Internal Properties
        /// <summary>
        /// The Outlook.Explorer instance which this object is monitoring
        /// </summary>
        internal Outlook.Explorer SubjectExplorer { get; private set; }

        /// <summary>
        /// The handle of the window of the monitored Outlook.Explorer
        /// </summary>
        internal IntPtr Handle { get; private set; }

        #endregion

        #region Constructor and Dispose
        internal OutlookExplorerHandler(IntPtr handle, Outlook.Explorer explorer)
        {
            Handle = handle;
            SubjectExplorer = explorer;

            if (explorer is Outlook.ExplorerEvents_10_Event events)
            {
                events.Activate += Explorer_Activate;
                events.Close += Explorer_Close;
                events.SelectionChange += Explorer_SelectionChange;
            }
        }

        public void Dispose()
        {
            if (SubjectExplorer is Outlook.ExplorerEvents_10_Event events)
            {
                events.Activate -= Explorer_Activate;
                events.Close -= Explorer_Close;
                events.SelectionChange -= Explorer_SelectionChange;
            }

            SubjectExplorer = null;
        }
        #endregion

        #region Private Methods
        private void OnSubjectActivated(object? sender, EventArgs args)
        {
            if (SubjectActivated != null)
            {
                SubjectActivated(sender, args);
            }
        }

        private void OnSubjectClose(object? sender, EventArgs args)
        {
            if (SubjectClose != null)
            {
                SubjectClose(sender, args);
            }
        }

        private void OnSubjectSelectionChanged(object? sender, EventArgs args)
        {
            if (SubjectSelectionChanged != null)
            {
                SubjectSelectionChanged(sender, args);
            }
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// Publisher of the Outlook.Explorer Activate event
        /// </summary>
        internal void Explorer_Activate()
        {
            // Activation is published only once per handler; later activations of the same
            // explorer are ignored.
            if (_eventFired.HasFlag(EventFired.Activation))
                return;

            _eventFired |= EventFired.Activation;

            OnSubjectActivated(this, EventArgs.Empty);
        }

        /// <summary>
        /// Publisher of the Outlook.Explorer Close event
        /// </summary>
        internal void Explorer_Close()
        {
            // Close is published at most once, even if Outlook raises it repeatedly.
            if (_eventFired.HasFlag(EventFired.Close))
                return;

            _eventFired |= EventFired.Close;

            // Subscribers to SubjectClose are notified before the Closed callback receives the
            // window handle.
            OnSubjectClose(this, EventArgs.Empty);

            if (Closed != null)
            {
                Closed(Handle);
            }
        }

        /// <summary>
        /// Publisher of the Outlook.Explorer SelectionChange event
        /// </summary>
        internal void Explorer_SelectionChange()
        {
            // Selection changes are not deduplicated and fire every time.
            OnSubjectSelectionChanged(this, EventArgs.Empty);
        }
        #endregion
    }
}
