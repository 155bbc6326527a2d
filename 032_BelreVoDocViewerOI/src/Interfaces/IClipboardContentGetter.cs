namespace BelreVo.DocViewerOI.Interfaces
{
    /// <summary>
    /// Interface to a clipboard content getter
    /// </summary>
    public interface IClipboardContentGetter
    {
        /// <summary>
        /// Returns clipboard content as a string.
        /// </summary>
        /// <returns>Clipboard content.</returns>
        string GetText();
    }
}
