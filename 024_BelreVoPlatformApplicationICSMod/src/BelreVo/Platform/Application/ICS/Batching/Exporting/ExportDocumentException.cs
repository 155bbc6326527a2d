using System;

namespace BelreVo.Platform.Application.ICS.Batching.Exporting
{
    /// <summary>
    /// An <see cref="Exception"/> type that is thrown when Export Document
    /// operations occur.
    /// </summary>
    public class ExportDocumentException : Exception
    {
        /// <summary>
        /// The inner exception carries the original cause of the failed export.
        /// </summary>
        public ExportDocumentException(string message, Exception innerException) : base(message, innerException)
        { }
    }
}
