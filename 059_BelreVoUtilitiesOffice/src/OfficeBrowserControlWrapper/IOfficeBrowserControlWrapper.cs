using System;
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser;

namespace BelreVo.Utilities.Office.OfficeBrowserControlWrapper
{
    /// <summary>
    /// Interface for <c>BrowserControl</c> wrapper for Office.
    /// </summary>
    public interface IOfficeBrowserControlWrapper : IDisposable
    {
        /// <summary>
        /// Loads the URL, if the Browser is not already busy. Retries for 10 times, once in every second, before giving up and displaying an error, if the Browser is busy.
        /// </summary>
        /// <param name="url">URL to load.</param>
        /// <param name="postData">Data to be send with POST request (if any).</param>
        /// <param name="headers">HTML headers to be send with request (if any).</param>
        void LoadUrl(string url, string postData = "", string headers = "");

        /// <summary>
        /// Stops loading the URL and clears the breadcrumbs.
        /// </summary>
        void StopLoadingUrl();

        /// <summary>
        /// Registers Javascript function (must be invoked in every new context).
        /// </summary>
        /// <param name="functionName">Function name.</param>
        /// <param name="namespaceName">Function namespace.</param>
        /// <param name="callback">Callback.</param>
        void RegisterJsFunction(string functionName, string namespaceName, Action<Array> callback);

        /// <summary>
        /// Registers blank Javascript event.
        /// </summary>
        /// <param name="functionName">Function name.</param>
        /// <param name="namespaceName">Function namespace.</param>
        void RegisterJsEvent(string functionName, string namespaceName);

        /// <summary>
        /// Returns the Javascript function (if exists).
        /// </summary>
        /// <param name="functionName">Function name.</param>
        /// <param name="namespaceName">Function namespace.</param>
        /// <returns>Javascript function.</returns>
        IJavaScriptFunction GetJsMethod(string functionName, string namespaceName);

        /// <summary>
        /// User control with <c>BrowserControl</c>.
        /// </summary>
        BrowserControl UserControl { get; }

        /// <summary>
        /// Invoked when the page load has ended. Make sure you listen to this event before calling <c>LoadUrl</c>.
        /// </summary>
        event BrowserControl.LoadEndedHandler LoadEnded;

        /// <summary>
        /// Invoked when the control is disposed.
        /// </summary>
        event EventHandler Closed;
    }
}
