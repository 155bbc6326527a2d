/*
 * Pairs a cached value with a flag saying whether it is valid; instances are immutable, and With
 * returns a changed copy.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache
{
    public class Invalidatable<T> where T : class, new()
    {
        private readonly T _data;
        private readonly Boolean _isValid;

        public Invalidatable(T data, Boolean isValid = true)
        {
            Contract.Requires(data != null);
            _data = data;
            _isValid = isValid;
        }

        /// <summary>
        /// Builds an empty placeholder: a freshly constructed T marked invalid, for use when no
        /// real value is available.
        /// </summary>
        public Invalidatable() : this(new T(), false)
        {
        }

        /// <summary>
        /// Null or omitted arguments keep the current value, so the main constructor's non-null
        /// requirement always holds.
        /// </summary>
        public Invalidatable<T> With(T value = null, Boolean? isValid = null) =>
            new Invalidatable<T>(
                value ?? _data,
                isValid ?? _isValid
                );

        public Boolean IsValid() => _isValid;
        public T Value
        {
            get { return _data; }
        }
    }
}
