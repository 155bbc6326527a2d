namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Delegate to handle the OnPrint or window.print event since it's implemented differently
    /// in various browsers.
    /// </summary>
    public interface PrintDelegate
    {
        /// <summary>
        /// Prints using the each browsers print implementation.
        /// </summary>
        void Print();
    }
}
