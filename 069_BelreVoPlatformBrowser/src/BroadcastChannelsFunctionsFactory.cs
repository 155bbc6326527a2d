/*
 * Builds the script channel functions around a wrapper of the given application. When the
 * application is null it returns a NullFunctionNotary instead, so callers get a notary either way.
 */
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public static class BroadcastChannelsFunctionsFactory
    {
        public static FunctionNotary Create(ComponentApplication app)
        {
            if (app == null)
            {
                return new NullFunctionNotary();
            }

            return new BroadcastChannelsFunctions(
                new BroadcastChannelsWrapperImpl(
                    app));
        }
    }
}
