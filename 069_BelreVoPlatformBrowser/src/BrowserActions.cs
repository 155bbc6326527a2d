namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Everything a page or its host can ask the browser to do.
    /// </summary>
    public interface BrowserActions : EditActions, ZoomActions, FocusActions, LoadActions, NavigationActions, PrintActions, RefreshActions, DevToolsActions
    {
    }
}
