/*
 * Forwards the share-as-email request straight to the ComponentApplication given at construction.
 */
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Browser
{
    public class ShareMenuWrapperImpl : ShareMenuWrapper
    {
        private ComponentApplication app;

        public ShareMenuWrapperImpl(ComponentApplication app)
        {
            this.app = app;
        }

        public void ShareComponentAsEmail()
        {
            this.app.ShareComponentAsEmail();
        }
    }
}
