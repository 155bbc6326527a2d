/*
 * A ShareMenuWrapper whose share-as-email call does nothing.
 */
namespace BelreVo.Platform.Browser
{
    public class NullShareMenuWrapper : ShareMenuWrapper
    {
        public void ShareComponentAsEmail()
        {
        }
    }
}
