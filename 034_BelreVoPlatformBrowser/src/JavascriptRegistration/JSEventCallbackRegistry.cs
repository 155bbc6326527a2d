using BelreVo.Interop.Browser;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Holds JavaScript callback functions attached to events.
    /// Callback functions are identified by a namespace and an event name.
    ///
    /// The method <see cref="Get(string,string)"/> should be used to retrieve an <see cref="IJavaScriptFunction"/>.
    /// </summary>
    public interface JSEventCallbackRegistry
    {
        /// <summary>
        /// Indicates whether a callback exists for <paramref name="eventName"/> event.
        /// </summary>
        bool Exists(string eventName, string namespaceName);

        /// <summary>
        /// Gets the <see cref="IJavaScriptFunction"/> the widget has set for the event <paramref name="eventName"/>.
        /// </summary>
        /// <param name="eventName">The name of the event.</param>
        /// <returns>The <see cref="IJavaScriptFunction"/> if one has been registered for <paramref name="eventName"/>
        /// For event's for which there are multiple callbacks registered, the last registered callback is returned.
        /// Returns null, if there are no callbacks registered for <paramref name="eventName"/>.</returns>
        IJavaScriptFunction Get(string eventName, string namespaceName);

        /// <summary>
        /// Sets the callback for the event <paramref name="eventName"/>.
        /// </summary>
        void Set(string eventName, string namespaceName, IJavaScriptFunction callback);

        /// <summary>
        /// Clears all registered callbacks.
        /// </summary>
        void Clear();

        /// <summary>
        /// Gets all registered callbacks for the event <paramref name="eventName"/>.
        /// </summary>
        IReadOnlyList<IJavaScriptFunction> GetAll(string eventName, string namespaceName);
    }
}
