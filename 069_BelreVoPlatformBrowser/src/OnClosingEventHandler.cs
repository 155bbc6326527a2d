/*
 * Contract that answers whether a pending close should be cancelled.
 */
namespace BelreVo.Platform.Browser
{
    public interface OnClosingEventHandler
    {
        bool CancelClose();
    }
}
