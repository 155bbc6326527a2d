/*
 * Adapts a BrowserApplicationInterface to ApplicationDirtyState by reading and writing its
 * ApplicationDirty flag. DirtyStateChanged is raised both when this wrapper sets a new value and
 * when the application reports a PropertyChanged for ApplicationDirty. A guard flag drops any
 * raise that happens while handlers are already running.
 */
using System;

namespace BelreVo.Platform.Browser
{
    public class ApplicationDirtyStateWrapper : ApplicationDirtyState
    {
        public event Action DirtyStateChanged = () => { };

        private readonly BrowserApplicationInterface browserApp;
        /// <summary>
        /// nameof yields "ApplicationDirty", the property name compared with
        /// PropertyChangedEventArgs.PropertyName.
        /// </summary>
        private const string ApplicationDirtyName = nameof(BrowserApplicationInterface.ApplicationDirty);

        private bool eventsEnabled = true;

        public ApplicationDirtyStateWrapper(BrowserApplicationInterface app)
        {
            browserApp = app;
            browserApp.PropertyChanged += browserApp_PropertyChanged;
        }

        private void browserApp_PropertyChanged(object sender,
                                                System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == ApplicationDirtyName)
            {
                RaiseDirtyStateChanged();
            }
        }

        public bool ApplicationDirty
        {
            get
            {
                return browserApp.ApplicationDirty;
            }
            set
            {
                // Writing the same value again neither writes nor raises.
                if (browserApp.ApplicationDirty != value)
                {
                    browserApp.ApplicationDirty = value;
                    RaiseDirtyStateChanged();
                }
            }
        }

        private void RaiseDirtyStateChanged()
        {
            // prevent recursive update in IImportantStatePersistance implementation

            if (eventsEnabled)
            {
                // The flag is cleared before handlers run, so a handler that sets ApplicationDirty
                // again causes no nested DirtyStateChanged.
                eventsEnabled = false;
                DirtyStateChanged();
                eventsEnabled = true;
            }
        }
    }
}
