namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    //----------------------------------------------------------------------------
    /// <summary>Edit Benchmarks Types.</summary>
    public enum BenchmarkIdentifierType
    {
        /// <summary>Dynamic Identifier type.</summary>
        Dynamic,
        /// <summary>Static Identifier type.</summary>
        Static
    }

    /// <summary>Source of a change to the benchmark identifiers.</summary>
    public enum BenchmarkIdentifiersChangedSource
    {
        /// <summary>
        /// Other is the first member, so it is value 0 and the default for an unset source. Changes
        /// caused by the user are told apart from exchange-driven ones.
        /// </summary>
        Other,
        UserModified,
        UserCleared,
        UserModifiedBenchmark,
        LocalExchangeChanged
    }
}
