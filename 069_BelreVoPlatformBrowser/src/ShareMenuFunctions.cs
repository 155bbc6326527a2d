/*
 * Exposes one JavaScript function, shareComponentAsEmail, which ignores its arguments and forwards
 * to the share-menu wrapper.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class ShareMenuFunctions : FunctionNotary
    {
        private static string shareComponent = "shareComponentAsEmail";
        private readonly ShareMenuWrapper shareMenu;

        public ShareMenuFunctions(ShareMenuWrapper shareMenu)
        {
            this.shareMenu = shareMenu;
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(shareComponent, JSNamespace.PromisesController, ShareComponentAsEmail);
            // The same method is also registered in the public namespace, so both names reach the
            // same behaviour.
            registry.RegisterPublicFunction(shareComponent, JSNamespace.PublicPromisesController, ShareComponentAsEmail);
        }

        public void ShareComponentAsEmail(Array arguments)
        {
            this.shareMenu.ShareComponentAsEmail();
        }
    }
}
