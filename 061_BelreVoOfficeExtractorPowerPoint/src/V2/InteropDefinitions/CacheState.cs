namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// The retrieval states of a cached property, as the slide, slide-show settings and slide-show
    /// view caches name them: the same states as <see cref="Core.Constants"/>.
    /// </summary>
    internal static class CacheState
    {
        public const byte Unknown = Core.Constants.RetrievalState_Unknown;
        public const byte Available = Core.Constants.RetrievalState_Available;
        public const byte Unavailable = Core.Constants.RetrievalState_NotAvailable;
    }
}
