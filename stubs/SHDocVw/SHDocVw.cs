// Stand-in for SHDocVw (Internet Explorer's browser interop), which no registry serves: only the
// interfaces that the parts name, with the members they call. Internet Explorer hands its browser
// to its add-ons (013's BHO); no browser runs here.
namespace SHDocVw
{
    /// <summary>
    /// The browser a page is shown in.
    /// </summary>
    public interface IWebBrowser2
    {
        /// <summary>The page's document (mshtml's HTMLDocument).</summary>
        object Document { get; }

        /// <summary>The browser's window handle.</summary>
        int HWND { get; }
    }

    /// <summary>
    /// Internet Explorer's browser.
    /// </summary>
    public interface InternetExplorer : IWebBrowser2
    {
    }

    /// <summary>
    /// The browser control's older automation interface (the source document manager's HTML viewer
    /// keeps it beside IWebBrowser2).
    /// </summary>
    public interface WebBrowser_V1
    {
        event DWebBrowserEvents_BeforeNavigateEventHandler BeforeNavigate;

        event DWebBrowserEvents_NewWindowEventHandler NewWindow;

        event DWebBrowserEvents_NavigateCompleteEventHandler NavigateComplete;
    }

    public delegate void DWebBrowserEvents_BeforeNavigateEventHandler(string URL, int Flags, string TargetFrameName, ref object PostData, string Headers, ref bool Cancel);

    public delegate void DWebBrowserEvents_NewWindowEventHandler(string URL, int Flags, string TargetFrameName, ref object PostData, string Headers, ref bool Processed);

    public delegate void DWebBrowserEvents_NavigateCompleteEventHandler(string URL);

    public delegate void DWebBrowserEvents2_NavigateErrorEventHandler(object pDisp, ref object URL, ref object Frame, ref object StatusCode, ref bool Cancel);

    /// <summary>
    /// The browser's events as the viewer's ActiveX instance offers them.
    /// </summary>
    public interface DWebBrowserEvents2_Event
    {
        event DWebBrowserEvents2_NavigateErrorEventHandler NavigateError;
    }
}
