/*
 * Contract for delivering a string message posted by page script.
 */
namespace BelreVo.Platform.Browser
{
    public interface PostMessageDelegate
    {
        void Send(string message);
    }
}
