/*
 * Carries the lifecycle of a settings screen as six events, each raised by a matching On method.
 * Each method copies the handler to a local before invoking it, so an unsubscribe between the null
 * check and the call cannot cause a null reference. Raising an event with no subscribers does
 * nothing. The two event-argument classes let handlers report back to whoever raised the event.
 */
using System;
using System.Windows; 

namespace BelreVo.COIWidgets.CoiHook
{
    public class SettingEvents
    {
        public event EventHandler<RoutedEventArgs> Loaded;
        public event EventHandler<SavingEventArgs> Saved;
        public event EventHandler<CancellingEventArgs> Cancelling;
        public event EventHandler<EventArgs> Closed;
        public event EventHandler<EventArgs> RestoreDefaults;
        public event EventHandler<EventArgs> RestoreOriginals;

        public void OnLoaded(RoutedEventArgs e)
        {
            var handler = Loaded;
            handler?.Invoke(this, e);
        }

        public void OnSaved(SavingEventArgs e)
        {
            EventHandler<SavingEventArgs> handler = Saved;
            handler?.Invoke(this, e);
        }

        public void OnCancelling(CancellingEventArgs e)
        {
            EventHandler<CancellingEventArgs> handler = Cancelling;
            handler?.Invoke(this, e);
        }

        public void OnRestoreDefaults(EventArgs e)
        {
            EventHandler<EventArgs> handler = RestoreDefaults;
            handler?.Invoke(this, e);
        }

        public void OnRestoreOriginals(EventArgs e)
        {
            EventHandler<EventArgs> handler = RestoreOriginals;
            handler?.Invoke(this, e);
        }

        public void OnClosed(EventArgs e)
        {
            EventHandler<EventArgs> handler = Closed;
            handler?.Invoke(this, e);
        }
    }

    public class CancellingEventArgs:RoutedEventArgs
    {
        public bool HasUnsavedSettings { get; set; } = false;
    }

    public class SavingEventArgs : RoutedEventArgs
    {
        private bool? _successfullyPersistedSettings = null;
        /// <summary>
        /// Once any handler sets this to false, later sets are ignored, and an unset value reads as
        /// true. For example, handlers setting true, false, true leave it false, so one failed
        /// handler marks the whole save as failed.
        /// </summary>
        public bool SuccessfullyPersistedSettings 
        {
            get => _successfullyPersistedSettings ?? true;
            set { 
                if (_successfullyPersistedSettings is false)
                {
                    return;
                }
                _successfullyPersistedSettings = value;
            }
        }
    }
}
