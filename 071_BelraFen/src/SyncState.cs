namespace BelraFen 
{
    /// <summary>
    /// Four states; Indeterminate is distinct from both newer states, so callers cannot treat an
    /// undetermined comparison as either side winning.
    /// </summary>
    public enum SyncState {
        /// <summary>
        /// Files are not the same - newer file is on the server
        /// </summary>
        ServerIsNewer,

        /// <summary>
        /// Files are not the same - newer file is local
        /// </summary>
        LocalIsNewer,

        /// <summary>
        /// Files are the same
        /// </summary>
        InSync,

        /// <summary>
        /// Cannot determine if local file is in sync with server file
        /// </summary>
        Indeterminate
    }
}
