/*
 * Adapts a BrowserApplicationInterface to NavigationProperties. Getters read through to the
 * application. Setters write through and then raise PropertyChanged with the names
 * NavigationPropertiesDispatcher switches on. Lock and unlock both funnel into one OnLockedChanged
 * call with no argument, so listeners read IsLocked to learn the new state.
 */
using BelreVo.Interop.Browser;
using BelreVo.Platform.ApplicationInterface;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BelreVo.Platform.Browser {
    public class NavigationPropertiesWrapper : NavigationProperties, INotifyPropertyChanged {
        private const string NavigationEnabledName = "NavigationEnabled";
        private const string NavigationMatchAllName = "NavigationMatchAll";

        public Action OnLockedChanged { get; set; }

        private BrowserApplicationInterface browserApp;
        /// <summary>
        /// Empty delegates let PropertyChanged and OnLockedChanged be invoked without null checks.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };
        public NavigationPropertiesWrapper(BrowserApplicationInterface browserApp) {
            this.browserApp = browserApp;
            this.OnLockedChanged = delegate { };
            // Subscribes to the application's lock events for the wrapper's lifetime.
            browserApp.OnLockedHandler += OnLocked;
            browserApp.OnUnLockedHandler += OnUnlocked;
        }

        private void OnLocked() {
            this.OnLockedChanged.Invoke();
        }

        private void OnUnlocked() {
            this.OnLockedChanged.Invoke();
        }

        public bool IsLocked { get { return this.browserApp.IsLocked; } }

        public bool IsNavigationEnabled {
            get { return this.browserApp.IsNavigationEnabled; }
            set {
                this.browserApp.IsNavigationEnabled = value;
                // Raised after the write even if the value did not change, so listeners push the
                // value again.
                this.PropertyChanged.Invoke(this, new PropertyChangedEventArgs(NavigationEnabledName));
            }
        }

        public bool NavigationMatchAll {
            get { return this.browserApp.ShouldNavigationMatchAllProperties; }
            set {
                this.browserApp.ShouldNavigationMatchAllProperties = value;
                this.PropertyChanged.Invoke(this, new PropertyChangedEventArgs(NavigationMatchAllName));
            }
        }

        public IDictionary<string, object> State { get { return this.browserApp.State; } }
    }
}
