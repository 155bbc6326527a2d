/*
 * Abstraction over a browser control: loading settings and a URL, registering JavaScript functions
 * and events under a namespace, and raising those events with arguments.
 */
using System.Collections.Generic;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BrataRex.Pitchly.Interfaces
{
    public interface IBrowserControlWrapper
    {
        void LoadSettings(IDictionary<string, object> configuration);
        void LoadUrl(string url);
        void RegisterJsFunction(string functionName, string namespaceName, JSAPIResultFunction function);
        void RegisterJsEvent(string eventName, string namespaceName);
        void ExecuteJsEvent(string eventName, string namespaceName, System.Array args);
    }
}
