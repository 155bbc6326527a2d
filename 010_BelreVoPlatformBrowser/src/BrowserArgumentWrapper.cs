/*
 * NavigationPropertiesWrapper presents a BrowserApplicationInterface as NavigationProperties. It
 * forwards lock state, the navigation switches and the state dictionary to the application. It
 * raises PropertyChanged after each switch is written. Both lock and unlock notifications from the
 * application feed a single OnLockedChanged callback. NavStatePropertyNotaryFactory builds the
 * notary implementation from a property manager and a JavaScript event callback registry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Browser.Settings;
using System.ComponentModel;

namespace BelreVo.Platform.Browser
{
    public class NavigationPropertiesWrapper : NavigationProperties, INotifyPropertyChanged
    {
        private BrowserApplicationInterface browserApp;
        /// <summary>
        /// Notifications for IsNavigationEnabled carry this literal, not the C# property name, so
        /// listeners must match "NavigationEnabled".
        /// </summary>
        private const string NavigationEnabledName = "NavigationEnabled";
        private const string NavigationMatchAllName = nameof(NavigationMatchAll);

        public NavigationPropertiesWrapper(BrowserApplicationInterface browserApp)
        {
            this.browserApp = browserApp;
            // A no-op default lets OnLocked and OnUnlocked invoke the callback without a null
            // check; assigning null later makes those invocations throw.
            OnLockedChanged = () => { };
            browserApp.OnLockedHandler += OnLocked;
            browserApp.OnUnLockedHandler += OnUnlocked;
        }

        private void OnLocked()
        {
            // Lock and unlock share one callback, so a listener reads IsLocked to learn which one
            // happened.
            OnLockedChanged.Invoke();
        }

        private void OnUnlocked()
        {
            OnLockedChanged.Invoke();
        }

        public Action OnLockedChanged { get; set; }

        public bool IsLocked
        {
            get
            {
                return browserApp.IsLocked;
            }
        }

        public bool IsNavigationEnabled
        {
            get
            {
                return browserApp.IsNavigationEnabled;
            }
            set
            {
                browserApp.IsNavigationEnabled = value;
                // Raised on every write, even when the value is unchanged.
                PropertyChanged(this, new PropertyChangedEventArgs(NavigationEnabledName));
            }
        }

        public bool NavigationMatchAll
        {
            get
            {
                return browserApp.ShouldNavigationMatchAllProperties;
            }
            set
            {
                browserApp.ShouldNavigationMatchAllProperties = value;
                PropertyChanged(this, new PropertyChangedEventArgs(NavigationMatchAllName));
            }
        }

        public System.Collections.Generic.IDictionary<string, object> State
        {
            get
            {
                return browserApp.State;
            }
        }

        /// <summary>
        /// The empty default handler lets the setters invoke PropertyChanged without a null check.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = (b, e) => { };
    }

    /// <summary>
    /// Create instance of NavStatePropertyNotary
    /// </summary>
    /// <remarks> 
    /// This is a simple decorator to hide the implementation from the EmbeddedBrowser PresentationLayer
    /// assemblies.
    /// </remarks>
    public static class NavStatePropertyNotaryFactory
    {
        /// <summary>
        /// Returns the concrete NavStatePropertyNotaryImpl typed only as NavStatePropertyNotary.
        /// </summary>
        public static NavStatePropertyNotary Create(JavascriptRegistration.PropertyManager manager, JavascriptRegistration.JSEventCallbackRegistry jsEventCallbackRegistry)
        {
            return new NavStatePropertyNotaryImpl(manager, jsEventCallbackRegistry);
        }
    }
}
