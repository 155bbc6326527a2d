using System;

namespace BelreVo.BralaFen.CoiHook
{
    /// <summary>
    /// Wrapper around desktop's IProgressMeter
    /// </summary>
    public interface IProgressMeterHelper
    {
        /// <summary>
        /// Raised when the user clicks cancel on the progress-meter.
        /// </summary>
        event EventHandler Canceled;

        /// <summary>
        /// Starts the progress-meter.
        /// </summary>
        void Show();

        /// <summary>
        /// Closes the progress-meter.
        /// </summary>
        void Close();
    }
}
