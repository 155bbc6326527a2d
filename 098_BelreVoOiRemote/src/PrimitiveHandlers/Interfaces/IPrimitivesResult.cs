using Newtonsoft.Json.Linq;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces
{
    /// <summary>
    /// Interface for components that represent composite results that may have errors associated
    /// with sub-ordinate results.
    /// </summary>
    interface IPrimitivesResult
    {
        /// <summary>
        /// True when <see cref="ErrorsToJToken"/> returns at least one error (with non-null value),
        /// possibly contained in a collection
        /// </summary>
        bool HasError { get; }

        /// <summary>
        /// Transforms errors into the appropriate JToken.  Only adds errors part of properties that
        /// are set, so innermost/child errors are added only if primitive result has been set.
        /// Implementations may provide to all properties (for their valid types)
        /// or to the same field used for returning the result, but this decision can be implementation
        /// dependent (whether error is wrapped too or whether it's easier to figure out parent result).
        /// </summary>
        /// <returns>A serialized JSON errors.</returns>
        JToken ErrorsToJToken();

        /// <summary>
        /// Used to annotate the primitives result with a unique identifier.
        /// </summary>
        /// <param name="traceId">The unique identifier to apply.</param>
        /// <returns>The primitives result instance with the applied <paramref name="traceId"/>.</returns>
        /// <remarks>
        /// The method has an object return type instead of a concrete generic: because the actual type for
        /// <see cref="PrimitivesResult{TResult}" /> may not Serializeable to JSON (and thus .ToString()). To workaround this, after
        /// executing the primitve during serialization a PrimitivesDynamicResult instance is created.
        /// </remarks>
        object WithTraceId(string traceId);
    }
}
