/*
 * Gives invalid-argument failures a shared primitives error: every constructor fixes the error
 * code to "InvalidArgument" and forwards any message or inner exception to the base exception.
 */
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Exceptions
{
    public class InvalidArgumentPrimitiveException : PrimitivesException
    {
        public InvalidArgumentPrimitiveException()
            : base("InvalidArgument")
        {
        }

        public InvalidArgumentPrimitiveException(string message)
            : base("InvalidArgument", message)
        {
        }

        public InvalidArgumentPrimitiveException(string message, Exception inner)
            : base("InvalidArgument", message, inner)
        {
        }
    }
}
