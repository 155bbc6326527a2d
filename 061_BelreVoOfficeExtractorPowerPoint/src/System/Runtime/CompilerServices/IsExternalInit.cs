namespace System.Runtime.CompilerServices
{
    /// <summary>
    /// Supplies the type that init-only setters and records need on a framework that lacks it, beside
    /// the attributes under System/Diagnostics/CodeAnalysis.
    /// </summary>
    internal static class IsExternalInit
    {
    }
}
