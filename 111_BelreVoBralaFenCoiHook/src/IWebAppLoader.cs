using System;

namespace BelreVo.BralaFen.CoiHook
{
    /// <summary>
    /// Loads the web app and reports cancellation and failure separately.
    /// </summary>
    public interface IWebAppLoader : IDisposable
    {
        /// <summary>
        /// Has the =FDS Autocomplete loaded the web-app once?
        /// </summary>
        bool HasAppLoaded { get; }

        /// <summary>
        /// Loads the url for the autocomplete web-app.
        /// </summary>
        /// <param name="isThisOnStartup">Should the progress-meter window be opened while loading?</param>
        void LoadUrlIfRequired(bool isThisOnStartup);

        /// <summary>
        /// Assists the calling object in determining whether the app hasn't loaded because user cancelled the request,
        /// or because the app failed to load otherwise.
        /// </summary>
        event EventHandler WebAppLoadCancelled;

        /// <summary>
        /// Assists the calling object in responding to the case when the app fails to load because of an error
        /// on this component's part, external services' part or on the client machine.
        /// </summary>
        event EventHandler<int> WebAppLoadFailed;

    }
}
