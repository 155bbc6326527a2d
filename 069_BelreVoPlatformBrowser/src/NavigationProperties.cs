using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Control for which navigation states need a reset
    /// </summary>
    public interface NavigationProperties : INotifyPropertyChanged
    {
        /// <summary>
        /// Indicates that navigation should be disabled when possible
        /// </summary>
        Action OnLockedChanged { get; set; }

        /// <summary>
        /// Indicates that the view should be locked/readonly regardless of capacity
        /// </summary>
        /// <returns></returns>
        bool IsLocked { get; }

        /// <summary>
        /// Exposes a way to change navigation to enabled / disabled.
        /// </summary>
        bool IsNavigationEnabled { get; set; }

        /// <summary>
        /// Indicates whether we should always reset the navigation state when going to a new URL
        /// or if there should be checks / if we should make sure that the URL is the same as the window._location.
        /// </summary>
        bool NavigationMatchAll { get; set; }

        /// <summary>
        /// State values stored by string key.
        /// </summary>
        IDictionary<string, object> State { get; }
    }
}
