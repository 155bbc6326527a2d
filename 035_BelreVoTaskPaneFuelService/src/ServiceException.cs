/*
 * Exception type that DataDirectService raises for every failure, carrying the original error as
 * its inner exception.
 */
using System;

namespace BelreVo.TaskPane.FuelService
{
    [Serializable]
    public class ServiceException : ApplicationException
    {
        public ServiceException()
        {
        }

        public ServiceException(string message)
            : base(message)
        {
        }

        public ServiceException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
