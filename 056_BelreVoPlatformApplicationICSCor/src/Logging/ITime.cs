namespace BelreVo.Platform.Application.ICS.Core.Logging
{
    /// <summary>
    /// Stores time
    /// In Microseconds. Because ticks is too small to hold the time lapse between actions.
    /// </summary>
    public interface ITime
    {
        /// <summary>
        /// Gets or sets the milliseconds.
        /// </summary>
        /// <value>
        /// The milliseconds.
        /// </value>
        long Milliseconds { get; set; }
    }
}
