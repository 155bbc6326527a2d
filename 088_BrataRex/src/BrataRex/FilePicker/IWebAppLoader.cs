/*
 * Disposable contract for loading a web app and reporting failed loads.
 */
using System;

namespace BrataRex.FilePicker
{
    public interface IWebAppLoader : IDisposable
    {
        bool HasAppLoaded { get; }
        void NavigateUrlOnLoad();

        event EventHandler<int> WebAppLoadFailed;
    }
}
