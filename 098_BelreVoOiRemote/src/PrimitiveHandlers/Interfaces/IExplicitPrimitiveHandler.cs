using System;
using System.Threading.Tasks;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces
{
    /// <summary>
    /// Interface for primitive handlers which require primitive-specific invokation logic.
    /// </summary>
    /// <remarks>
    /// Do not use this interface for new implementations, as it is obsolete.
    /// Migrate to IPrimitiveHandler with the new primitive handler scheme
    /// which is invoked by PrimitiveHandlerInvoker.
    /// </remarks>
    [System.Obsolete("Migrate to IPrimitiveHandler with the new primitive handler scheme which is invoked by PrimitiveHandlerInvoker.")]
    public interface IExplicitPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Receives the raw argument array and parses it itself, unlike handlers run by
        /// PrimitiveHandlerInvoker.
        /// </summary>
        Task<object> InvokeAsync(Array arguments);
    }
}
