using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces
{
    /// <summary>
    /// Provides a unified abstract enumerable of IPrimitiveHandler.
    /// </summary>
    interface IOfficePrimitivesHandlersFactory
    {
        /// <summary>
        /// Produces an enumerable list of <see cref="IPrimitiveHandler"/> objects, representing
        /// all command primitive handlers that can work across both Office applications (without knowledge of
        /// the executing application).
        /// </summary>
        /// <returns>An enumerable list of <see cref="IPrimitiveHandler"/> objects.</returns>
        IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers();
    }
}
