/*
 * Holds the state a text template writes into. Write appends to a StringBuilder created on first
 * use, and Error adds messages to an error collection also created on first use. ToStringHelper
 * formats values in the invariant culture. Session is a settable dictionary that this class itself
 * never reads.
 */
namespace BelreVo.Platform.Dialogs
{
    using System;
    using System.CodeDom.Compiler;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Text;

    /// <summary>
    /// Base of the error page template: the text written so far, the template's errors and the
    /// session data it is given.
    /// </summary>
    public class DefaultErrorPageBase
    {
        private StringBuilder generationEnvironmentField;
        private CompilerErrorCollection errorsField;
        private readonly ToStringInstanceHelper toStringHelperField = new ToStringInstanceHelper();

        protected StringBuilder GenerationEnvironment
        {
            // Created on first use, so the getter never returns null; assigning another builder
            // sends all later Write calls to it.
            get { return generationEnvironmentField ?? (generationEnvironmentField = new StringBuilder()); }
            set { generationEnvironmentField = value; }
        }

        public CompilerErrorCollection Errors
        {
            get { return errorsField ?? (errorsField = new CompilerErrorCollection()); }
        }

        public virtual IDictionary<string, object> Session { get; set; }

        public ToStringInstanceHelper ToStringHelper
        {
            get { return toStringHelperField; }
        }

        public void Write(string textToAppend)
        {
            GenerationEnvironment.Append(textToAppend);
        }

        public void Error(string message)
        {
            // Only ErrorText is set; line, column and file name keep their defaults.
            Errors.Add(new CompilerError { ErrorText = message });
        }

        /// <summary>
        /// Writes values in the invariant culture.
        /// </summary>
        public class ToStringInstanceHelper
        {
            public string ToStringWithCulture(object objectToConvert)
            {
                // Null is rejected rather than written as an empty string.
                if (objectToConvert == null)
                    throw new ArgumentNullException(nameof(objectToConvert));
                // IConvertible values such as numbers use the invariant culture, so 1.5 is written
                // as "1.5" in any current culture; other objects use their own ToString.
                return objectToConvert is IConvertible convertible
                    ? convertible.ToString(CultureInfo.InvariantCulture)
                    : objectToConvert.ToString();
            }
        }
    }
}
