using System.Runtime.InteropServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

/// <summary>
/// Each getter here returns null on any exception, so a missing COM value and a failed call look
/// the same to callers.
/// </summary>
internal static class ComSafeAccessor
{
    /// <summary>
    /// Safely invokes a COM property getter, returning null if an exception is caught (e.g., COMException).
    /// </summary>
    public static TResult? TryGet<TResult>(Func<TResult?> getter)
        where TResult : class
    {
        try
        {
            return getter();
        }
        catch (COMException)
        {
            // Swallow COM exceptions (e.g., "value not set").
            return null;
        }
        catch (Exception)
        {
            // Swallow other exceptions (e.g., invalid cast).
            return null;
        }
    }

    /// <summary>
    /// Safely invokes a COM property getter, returning null if an exception is caught (e.g., COMException).
    /// </summary>
    public static TResult? TryGet<TResult>(Func<TResult?> getter)
        where TResult : struct
    {
        try
        {
            return getter();
        }
        catch (COMException)
        {
            // Swallow COM exceptions (e.g., "value not set").
            return null;
        }
        catch (Exception)
        {
            // Swallow other exceptions (e.g., invalid cast).
            return null;
        }
    }

    /// <summary>
    /// Safely invokes a COM property getter that returns a struct type, converting successful results to nullable.
    /// </summary>
    public static TResult? TryGetAsNullable<TResult>(Func<TResult> getter)
        where TResult : struct
    {
        try
        {
            return getter();
        }
        catch (COMException)
        {
            // Swallow COM exceptions (e.g., "value not set").
            return null;
        }
        catch (Exception)
        {
            // Swallow other exceptions (e.g., invalid cast).
            return null;
        }
    }

    /// <summary>
    /// This is the only place that logs COM errors with their HRESULT formatted as 8 hex digits.
    /// </summary>
    private static void LogComError(COMException ex)
    {
        OfficeExtractorLogger.Error(
            $"COMException caught in ComSafeAccessor: HRESULT=0x{ex.ErrorCode:X8}, Message={ex.Message}",
            ex);
    }
}
