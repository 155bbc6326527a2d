using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Defines a set of args that can be held after the format is solved
    /// </summary>
    /// <remarks>This structure is immutable</remarks>
    public struct StringFormat : IEquatable<StringFormat>
    {
        ///<summary>
        /// The format string with the arguments spaced in it like in <seealso cref="string.Format(string, object[])"/>
        ///</summary>
        public string _format;

        /// <summary>
        /// Always a private List copy, so a change to the caller's sequence does not affect this
        /// value.
        /// </summary>
        private IEnumerable<string> _arguments;

        #region Accessors

        /// <summary>
        /// The format string to apply the arguments to
        /// </summary>
        public string Format { get { return _format; } }

        ///<summary>
        /// Returns a set of arguments for this format.
        ///</summary>
        public IEnumerable<string> Arguments { get { return _arguments; } }

        /// <summary>
        /// The empty <see cref="StringFormat"/>, a special value <br/>
        /// with no <see cref="Format"/> or <see cref="Arguments"/>
        /// </summary>
        public static StringFormat Empty { get { return _empty; } }

        #endregion

        ///<summary>
        /// Creates a new string with a general format
        ///</summary>
        ///<param name="format">The desired string format</param>
        public StringFormat(string format)
            : this(format, Enumerable.Empty<string>())
        { }

        ///<summary>
        /// Creates a new string with a general format and the associated arguments
        ///</summary>
        ///<param name="format">The desired string format</param>
        ///<param name="args">Arguments for the format string</param>
        public StringFormat(string format, IEnumerable<string> args)
        {
            if (format == null)
                throw new ArgumentNullException("format");
            if (args == null)
                throw new ArgumentNullException("args");
            Contract.EndContractBlock();

            _format = format;
            _arguments = new List<string>(args);
        }

        public override string ToString()
        {
            // default(StringFormat) has a null Format and null Arguments, so ToString and Equals
            // throw on it. Only values built by a constructor are usable.
            Contract.Ensures(Contract.Result<string>() != null);

            // With no arguments the format is returned as-is, so braces are not unescaped. With
            // arguments, "{{" becomes "{".
            string result = Arguments.Any() ? string.Format(Format, Arguments.ToArray()) // if there is more than empty args then use this
                : Format; // only return the format

            return result;
        }

        ///<summary>
        /// Returns a ToString that transform the arguments and formats it
        ///</summary>
        ///<param name="argTransform">Function that transforms the argument into its desired string</param>
        public string ToString(Func<string, string> argTransform)
        {
            if (argTransform == null)
                throw new ArgumentNullException("argTransform");
            Contract.EndContractBlock();

            if (!Arguments.Any())
                return Format;

            // transform the arguments
            IEnumerable<string> trans = Arguments.Select(argTransform);

            // compose the new string
            return string.Format(Format, trans.ToArray());
        }

        public override bool Equals(object right)
        {
            if (right == null)
                return false;

            // Boxing makes these always different references, so this check never returns true.
            if (ReferenceEquals(this, right))
                return true;

            if (GetType() != right.GetType())
                return false;

            return Equals((StringFormat)right);
        }

        public override int GetHashCode()
        {
            // The hash combines the format with each argument, so values that are equal hash the
            // same.
            unchecked
            {
                int hash = Format.GetHashCode();
                foreach (string arg in Arguments)
                    hash = hash * 31 + (arg == null ? 0 : arg.GetHashCode());
                return hash;
            }
        }

        public bool Equals(StringFormat other)
        {
            return Format == other.Format &&
                   Arguments.SequenceEqual(other.Arguments);
        }

        public static bool operator ==(StringFormat lhs, StringFormat rhs)
        {
            return lhs.Equals(rhs);
        }

        public static bool operator !=(StringFormat lhs, StringFormat rhs)
        {
            return !lhs.Equals(rhs);
        }

        private static StringFormat _empty = new StringFormat(String.Empty, Enumerable.Empty<String>());
    }
}
