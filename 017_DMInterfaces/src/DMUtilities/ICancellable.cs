namespace DMUtilities
{
    /// <summary>
    /// Represents a class that can be cancelled too.
    /// </summary>
    public interface ICancellable
    {
        /// <summary>
        /// Returns whether or not the process has been cancelled.
        /// </summary>
        bool IsCancelled { get; }

        /// <summary>
        /// Returns whether or not the loop should continue processing the message loop.
        /// </summary>
        bool ShouldPumpMessageLoop { get; }

    }
}
