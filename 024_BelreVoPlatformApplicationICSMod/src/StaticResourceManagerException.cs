/*
 * Exception for static resource manager failures, offering the usual constructors: none, a
 * message, a message with an inner exception, and the serialization form.
 */
using BelreVo.Platform.Application.ICS.Core.Logging;
using System;
using System.Windows;
using System.Windows.Markup;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Static Resource Manager exception
    /// </summary>
    public class StaticResourceManagerException : Exception
    {
        public StaticResourceManagerException()
        {
        }

        public StaticResourceManagerException(string message)
            : base(message)
        {
        }

        public StaticResourceManagerException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        /// <summary>
        /// Lets runtime serialization rebuild the exception from stored data.
        /// </summary>
        public StaticResourceManagerException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
            : base(info, context)
        {
        }
    }
}
