/*
 * Runs a getter and reports through a bool whether it produced a non-null value, turning any
 * exception into false with a default result.
 */
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

internal static class SafeAccessor
{
    public static bool TryGet<TResult>(
        Func<TResult?> getter,
        [NotNullWhen(true)] out TResult? result)
    {
        try
        {
            result = getter();
            // A null return counts as failure.
            return result is not null;
        }
        catch (COMException)
        {
            result = default;
            return false;
        }
        catch (Exception)
        {
            result = default;
            return false;
        }
    }
}
