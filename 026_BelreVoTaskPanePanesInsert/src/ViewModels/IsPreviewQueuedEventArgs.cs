/*
 * Event data recording whether a preview is queued; the value is fixed when created.
 */
using System;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class IsPreviewQueuedEventArgs : EventArgs
    {
        public bool IsPreviewQueued { get; private set; }

        public IsPreviewQueuedEventArgs(bool isPreviewQueued)
        {
            IsPreviewQueued = isPreviewQueued;
        }
    }
}
