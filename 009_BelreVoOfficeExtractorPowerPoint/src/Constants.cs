namespace BelreVo.OfficeExtractor.PowerPoint.Core
{
    /// <summary>
    /// Retrieval states of the cached interop views: a property not yet read, read with a value, or
    /// not available (null, or the read failed). Once set past Unknown a state never goes back.
    /// </summary>
    public static class Constants
    {
        public const byte RetrievalState_Unknown = 0;
        public const byte RetrievalState_Available = 1;
        public const byte RetrievalState_NotAvailable = 2;

        /// <summary>
        /// A read that fails with an exception other than a COM error also leaves the value not
        /// available.
        /// </summary>
        public const bool DefaultToRetrievalState_NotAvailableWhenExceptional = true;
    }
}
