/*
 * Contract for running a JavaScript onSave callback; CefMpOnSaveExecutor implements it.
 */
using BelreVo.Interop.Browser;

namespace BelreVo.Platform.Browser
{
    public interface OnSaveEventExecutor
    {
        void ExecuteCallback(IJavaScriptFunction callback);
    }
}
