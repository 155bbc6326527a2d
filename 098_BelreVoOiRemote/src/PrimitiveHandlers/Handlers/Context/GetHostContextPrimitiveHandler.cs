/*
 * Returns the host context for one UI type fixed at construction, under the primitive name
 * context.getHostContext. The provider is required, while the UI type is stored as given. Invoke
 * takes no input and passes that stored type to the provider on every call.
 */
using System;
using BelreVo.OiRemote.HostContext.Enums;
using BelreVo.OiRemote.HostContext.Interfaces;
using BelreVo.OiRemote.HostContext.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Context
{
    public class GetHostContextPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IHostContextProvider _hostContextProvider;
        private readonly HostContextUiType _hostContextUiType;

        public GetHostContextPrimitiveHandler(IHostContextProvider hostContextProvider, HostContextUiType uiType)
        {
            _hostContextProvider = hostContextProvider ?? throw new ArgumentNullException(nameof(hostContextProvider));
            _hostContextUiType = uiType;
        }

        public string Name
        {
            get { return "context.getHostContext"; }
        }

        public HostContext.Models.HostContext Invoke()
        {
            return _hostContextProvider.GetHostContext(_hostContextUiType);
        }
    }
}
