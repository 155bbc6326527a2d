using BelreVo.OiRemote.PrimitiveHandlers.Models;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces
{
    /// <summary>
    /// Maps known primitive exceptions to canonical error codes.
    /// </summary>
    public interface IPrimitivesErrorCodesConverter
    {
        /// <summary>
        /// Maps exceptions of known type to their corresponding canonical error code.
        /// </summary>
        /// <param name="exception">the exception to transform</param>
        /// <returns>The corresponding error code from <see cref="PrimitivesErrorCodes"/> for the given exception.</returns>
        string ConvertFromException(Exception exception);
    }
}
