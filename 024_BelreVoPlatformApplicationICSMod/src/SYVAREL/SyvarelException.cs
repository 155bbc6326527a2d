using System;
using System.Runtime.Serialization;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL
{
    /// <summary>
    /// Application Link and SYVAREL commands done by ALVATEC should be using a separate exception type that can be
    /// caught if needed, to distinguish application link and normal problems.
    /// </summary>
    [Serializable]
    public sealed class SyvarelException : Exception
    {
        #region Constructors

        /// <summary>
        /// Standard exception constructor set, including the serialization constructor needed by
        /// [Serializable].
        /// </summary>
        public SyvarelException()
        {
        }

        public SyvarelException(string message) : base(message)
        {
        }

        /// <summary>
        /// The message is built with string.Format, so braces in format must be valid placeholders
        /// or construction throws FormatException.
        /// </summary>
        public SyvarelException(string format, params object[] args) : base(string.Format(format, args))
        {
        }

        public SyvarelException(string message, Exception innerException) : base(message, innerException)
        {
        }

        public SyvarelException(string format, Exception innerException, params object[] args)
            : base(string.Format(format, args), innerException)
        {
        }

        public SyvarelException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        #endregion
    }
}
