namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Charting
{
    /// <summary>
    /// Command names passed to Active Graph processing.
    /// </summary>
    public static class ActiveGraphCommands
    {
        /// <summary>
        /// Activated when an Object Action needs to be performed.
        /// </summary>
        public const string ObjectAction = "ObjectAction";
    }
}
