namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

/// <summary>
/// Extension helpers that carry a missing value through a conversion instead of calling the
/// converter on it.
/// </summary>
internal static class NullableConversionExtensions
{
    /// <summary>
    /// Converts to nullable destination type if input value HasValue.
    /// </summary>
    /// <typeparam name="TInput">Input struct type.</typeparam>
    /// <typeparam name="TOutput">Output value type.</typeparam>
    /// <param name="nullable">Nullable input value.</param>
    /// <param name="converter">Function to convert the input value.</param>
    /// <returns>Nullable value from converter, or null if input is not valid.</returns>
    public static TOutput? ConvertIfHasValue<TInput, TOutput>(
        this TInput? nullable,
        Func<TInput, TOutput> converter)
        where TInput : struct
        where TOutput : struct =>
        nullable.HasValue
            ? converter(nullable.Value)
            : default(TOutput?);
}
