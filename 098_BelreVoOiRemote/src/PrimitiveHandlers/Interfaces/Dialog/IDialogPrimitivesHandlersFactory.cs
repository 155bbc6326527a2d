using System.Collections.Generic;
using BelreVo.OiRemote.Windows.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Dialog
{
    /// <summary>
    /// Provides unified abstract enumerable of dialog context-specific IPrimitiveHandler objects, based
    /// on the current execution context.
    /// </summary>
    interface IDialogPrimitivesHandlersFactory
    {
        /// <summary>
        /// Produces an enumerable list of <see cref="IPrimitiveHandler"/> objects, representing
        /// all primitive handlers that can work within the dialog context (without knowledge of
        /// the executing Office application).
        /// </summary>
        /// <returns>An enumerable list of <see cref="IPrimitiveHandler"/> objects.</returns>
        IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers(IOiRemoteWindow window);
    }
}
