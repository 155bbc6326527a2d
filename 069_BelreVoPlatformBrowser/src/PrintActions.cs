/*
 * A single print command for a browser view.
 */
namespace BelreVo.Platform.Browser
{
    public interface PrintActions
    {
        void Print();
    }
}
