using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.UserFileSystem
{
    /// <summary>
    /// Builds the userFileSystem primitive handlers. These do not depend on the Office application,
    /// so one set serves every host.
    /// </summary>
    interface IUserFileSystemPrimitiveHandlersFactory
    {
        /// <summary>
        /// Produces an enumerable list of <see cref="IPrimitiveHandler"/> objects, representing
        /// all primitive handlers that can work within the dialog context (without knowledge of
        /// the executing Office application).
        /// </summary>
        /// <returns>An enumerable list of <see cref="IPrimitiveHandler"/> objects.</returns>
        IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers();
    }
}
