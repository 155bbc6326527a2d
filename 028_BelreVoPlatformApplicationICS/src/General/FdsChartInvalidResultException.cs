/*
 * Exception that carries only a message, with no inner exception.
 */
using System;

namespace BelreVo.Platform.Application.ICS.General
{
    public class FdsChartInvalidResultException : System.Exception
    {
        public FdsChartInvalidResultException(string message) : base(message)
        {
        }
    }
}
