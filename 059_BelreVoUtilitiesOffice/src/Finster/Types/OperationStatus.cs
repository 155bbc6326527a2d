namespace BelreVo.Utilities.Office.Finster.Types
{
    /// <summary>
    /// Operation status when performing a finster operation
    /// </summary>
    public enum OperationStatus
    {
        /// <summary>
        /// The default value, 0, is NotImplemented, not Success.
        /// </summary>
        NotImplemented = 0,
        Success,
        Failure
    }
}
