/*
 * Exception type with the three conventional constructors, each passing its message and inner
 * exception to Exception unchanged; it adds no state.
 */
using System;

namespace BelreVo.Office.MenuResource
{
    public class CaccessExpSyntaxException : Exception
    {
        public CaccessExpSyntaxException()
        {
        }

        public CaccessExpSyntaxException(string message)
            : base(message)
        {
        }

        public CaccessExpSyntaxException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
