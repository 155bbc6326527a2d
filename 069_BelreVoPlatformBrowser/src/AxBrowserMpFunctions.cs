using System;
using BelreVo.Interop.BrowserMp;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Browser operations the host window calls on the embedded component.
    /// </summary>
    public interface AxBrowserMpFunctions
    {
        bool CanGoBack { get; }
        bool CanGoForward { get; }
        void Copy();
        void Cut();
        void Delete();

        ///<summary>
        /// Deprecated. Domain whitelisting has been removed. This method is a no-op.
        /// </summary>
        [Obsolete("Deprecated. Domain whitelisting has been removed. This method is a no-op.")]
        void DisableDomainWhitelisting(bool disableWhitelisting);

        /// <summary>
        /// Indicates that whitelisting is enabled or disabled
        /// </summary>
        void DisableSecureWhitelisting(bool disableWhitelisting);

        /// <summary>
        /// Indicates that Javascript API can be enabled/disabled
        /// </summary>
        void DisableJavascriptApi(bool disableJavascriptApi);

        /// <summary>
        /// Zero is the default level used by ZoomState.
        /// </summary>
        double ZoomLevel { get; set; }

        void SetWindowPosToZero();

        void SetSize(int width, int height);

        /// <summary>
        /// Runs the given script in the loaded page.
        /// </summary>
        void Execute(string javaScript);

        void ForceGarbageCollection();
        void GoBack();
        void GoForward();

        /// <summary>
        /// Enable or disable the find-on-page feature of the browser component
        /// </summary>
        bool EnableFindFeature { get; set; }

        void LaunchInspector();
        void LoadSourceString(string sourceString, string target);
        void LoadUrl(string url);
        /// <summary>
        /// Overload for sending post data and extra headers with the request.
        /// </summary>
        void LoadUrl(string url, string postData, string headers);
        void Paste();
        void Print();
        void Redo();
        void RegisterEvent(string eventName, string namespaceName);
        void RegisterFunction(string functionName, string namespaceName);
        void RegisterProperty(string propertyName, string namespaceName, PropertyAccessType propertyAccessType);
        void Reload();
        void ForceReload();
        void SelectAll();
        void SetAuthentication(AuthType authType, Array authArgs);
        void ShowFindDialog();
        void StartDownload(string url);
        void StopLoad();
        void Undo();
        void ViewSource();
        void SetFocus(bool setFocus);

        void RegisterPublicFunction(string functionName, string namespaceName);
        void RegisterPublicEvent(string eventName, string namespaceName);

        /// <summary>
        /// Represents the width of the browser window
        /// </summary>
        int WindowWidth { get; }

        /// <summary>
        /// Represents the height of the browser window
        /// </summary>
        int WindowHeight { get; }
    }
}
