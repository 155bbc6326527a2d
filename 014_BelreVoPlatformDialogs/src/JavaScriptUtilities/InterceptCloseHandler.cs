/*
 * Contract for asking page script whether a close should be cancelled.
 */
namespace BelreVo.Platform.Dialogs.JavaScriptUtilities
{
    using BelreVo.Interop.Browser;

    public interface InterceptCloseHandler
    {
        bool HandleInterceptClose(IJavaScriptFunction callback);

        void CancelClose();
    }
}
