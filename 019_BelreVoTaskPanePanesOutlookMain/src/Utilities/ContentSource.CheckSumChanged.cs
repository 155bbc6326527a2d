using System;

#pragma warning disable 1591

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    /* ContentSource - determines the relative stability of text content.
     * CheckSum - the current checksum (the content might not be completely determined at this point)
     * Stable - true, if the CheckSum represents a fixed version of the text content.
     * Text - Null, unless the CheckSum is valid and the Content is Stable
     * Valid - true, if we've detected the general content type
     */
    /// <summary>
    /// Consumers call AwaitStable and read Text and CheckSum only after the callback runs.
    /// </summary>
    public abstract partial class ContentSource : IDisposable
    {
        public event EventHandler<CheckSumChangedEventArgs> CheckSumChanged;
    }
}
