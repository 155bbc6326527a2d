using System;
using System.Runtime.Serialization;

namespace BelreVo.Utilities.Office.OfficePreferences
{
    /// <summary>
    /// This is meant to be used when an error is detected in a preferences dialog and the user should be notified.
    /// </summary>
    public class PreferencesException : ApplicationException
    {
        public PreferencesException() : base() { }
        public PreferencesException(string message) : base(message) { }
        public PreferencesException(string message, Exception ie) : base(message, ie) { }
        /// <summary>
        /// Serialization constructor, so the exception can cross serialization boundaries.
        /// </summary>
        public PreferencesException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context) { }
    }
}
