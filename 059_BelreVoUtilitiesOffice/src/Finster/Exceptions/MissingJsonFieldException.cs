/*
 * Exception that carries only a message, which it passes unchanged to the base Exception.
 */
using System;

namespace BelreVo.Utilities.Office.Finster.Exceptions
{
    internal class MissingJsonFieldException : Exception
    {
        public MissingJsonFieldException(string message)
            : base(message)
        {

        }
    }
}
