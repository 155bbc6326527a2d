/*
 * Wraps a ComponentApplication in the share-menu bridge. A null application gets a
 * NullFunctionNotary instead, so callers need no null check.
 */
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public static class ShareMenuFunctionsFactory
    {
        public static FunctionNotary Create(ComponentApplication app)
        {
            if (app != null)
            {
                return new ShareMenuFunctions(new ShareMenuWrapperImpl(app));
            }
            else
            {
                return new NullFunctionNotary();
            }
        }
    }
}
