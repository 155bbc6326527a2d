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
}
