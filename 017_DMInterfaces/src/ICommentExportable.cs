namespace DMInterfaces
{
    /// <summary>
    /// What exporting comments asks of a linked item's piece: where it stands and whether it is gone.
    /// </summary>
    public interface ICommentExportable
    {
        /// <summary>
        /// Takes an Excel range as object to avoid a hard interop dependency.
        /// </summary>
        bool IsWithinRange(object range);
        /// <summary>
        /// Settable flag, so an item can be marked deleted in place rather than removed.
        /// </summary>
        bool Deleted { get; set; }
        string ExternalAddress { get; }
    }
}
