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
    public delegate void ContentSourceConfirmationFunc(ContentSource contentSource);
    /// <summary>
    /// Carries the new checksum to CheckSumChanged listeners.
    /// </summary>
    public class CheckSumChangedEventArgs : EventArgs
    {
        public string CheckSum { get; set; }
        public CheckSumChangedEventArgs(string checkSum)
        {
            CheckSum = checkSum;
        }
    }
    /// <summary>
    /// Consumers call AwaitStable and read Text and CheckSum only after the callback runs.
    /// </summary>
    public abstract class ContentSource : IDisposable
    {
        public abstract string CheckSum { get; }
        public abstract bool Stable { get; }
        public abstract string Text { get; }
        public abstract bool Valid { get; }
        public abstract void AwaitStable(ContentSourceConfirmationFunc stabilityConfirmedFunc);
        public abstract ContentView GetView();

        public virtual void Dispose()
        {
        }
        public event EventHandler<CheckSumChangedEventArgs> CheckSumChanged;
        // Intended to be used in derived classes that support the CheckSumChanged event
        protected void OnCheckSumChangedHandler(CheckSumChangedEventArgs args)
        {
            // The null-conditional call skips raising the event when no handler is attached.
            CheckSumChanged?.Invoke(this, args);
        }
    }
}
