namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// The success codes the native interfaces return under PreserveSig.
    /// </summary>
    internal static class ManagedHResult
    {
        internal const int S_OK = 0;
        internal const int S_FALSE = 1;
    }
}
