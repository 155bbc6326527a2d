namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Focus control for the browser window.
    /// </summary>
    public interface FocusActions
    {
        /// <summary>
        /// Indicates that focus should be set on (or off of) this browser window.
        /// </summary>
        void SetFocus(bool setFocus);
    }
}
