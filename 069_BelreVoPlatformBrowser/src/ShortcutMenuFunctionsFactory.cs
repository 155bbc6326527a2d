/*
 * Builds the chain from application to menu wrapper to delegate to JavaScript function bridge. A
 * null application gets a NullFunctionNotary instead.
 */
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public static class ShortcutMenuFunctionsFactory
    {
        public static FunctionNotary Create(ComponentApplication app)
        {
            if (app != null)
            {
                return new ShortcutMenuFunctions(
                    new ShortcutMenuFunctionsDelegateImpl(
                        new ShortcutMenuWrapperImpl(app)
                    )
                );
            }
            else
            {
                return new NullFunctionNotary();
            }
        }
    }
}
