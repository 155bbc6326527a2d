using BelreVo.DocViewerOI.Interfaces;

namespace BelreVo.DocViewerOI.Services
{
    using System.Windows;
    
    /// <summary>
    /// Provides access to the Clipboard.
    /// </summary>
    internal class ClipboardContentGetter : IClipboardContentGetter
    {
        /// <summary>
        /// Gets the clipboard text.
        /// </summary>
        /// <returns>Text from clipboard.</returns>
        public string GetText()
        {
            // WPF clipboard access needs an STA thread; an empty clipboard yields an empty string
            // rather than null.
            return Clipboard.GetText();
        }
    }
}
