namespace BrataRex
{
    /// <summary>
    /// Indeterminate progress window whose cancel state and pumping come from the tracker; base
    /// components are not loaded here.
    /// </summary>
    public class SmartAuditingProgressBarWindow : ProgressBarWindow
    {
        public override bool IsIndeterminate => true;

        public SmartAuditingProgressBarWindow(DMUtilities.ICancellable tracker)
        {
            _tracker = tracker;
        }

        public override bool Cancelled => _tracker.IsCancelled;

        /// <summary>
        /// Ignores description and value; it only pumps messages when the tracker asks.
        /// </summary>
        public override void Update(string description, double value = -1)
        {
            // do not pump the message loop so often because this dialog is used a lot.
            if (_tracker.ShouldPumpMessageLoop)
            {
                // Forces the Windows Forms pump whatever the constructor setting was.
                ForceUpdate(true);
            }
        }

        #region private instance field(s)

        private readonly DMUtilities.ICancellable _tracker;

        #endregion
    }
}
