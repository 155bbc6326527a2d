using BelreVo.Interop.Browser;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BelreVo.Platform.Browser {
    /// <summary>
    /// Stands in when there is no host: never locked, setters ignored, and OnLockedChanged is never
    /// raised.
    /// </summary>
    public class NullNavigationProperties : NavigationProperties, INotifyPropertyChanged {
        public Action OnLockedChanged { get; set; }
        public bool IsLocked { get { return false; } }
        public bool IsNavigationEnabled { get { return false; } set { } }
        public bool NavigationMatchAll { get { return false; } set { } }
        /// <summary>
        /// Returns a new empty dictionary each call, so anything written to it is lost.
        /// </summary>
        public IDictionary<string, object> State { get { return new Dictionary<string, object>(); } }
        public event PropertyChangedEventHandler PropertyChanged = delegate { };
    }
}
