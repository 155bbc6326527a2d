/*
 * A single command that shares the component as an email.
 */
namespace BelreVo.Platform.Browser
{
    public interface ShareMenuWrapper
    {
        void ShareComponentAsEmail();
    }
}
