namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Methods for navigating back and forward in the loaded content
    /// </summary>
    public interface NavigationActions
    {
        void GoBack();
        void GoForward();
    }
}
