namespace BelreVo.Platform.Application.ICS.Core
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// Creates an <see cref="IEqualityComparer{T}"/> from delegates.
    /// </summary>
    public static class DelegateEqualityComparer
    {
        /// <summary>
        /// Creates an <see cref="IEqualityComparer{T}"/> from a <see cref="Func{T, T, bool}"/>.
        /// </summary>
        /// <typeparam name="T">The type to compare.</typeparam>
        /// <param name="equalityFunc">The equality function.</param>
        /// <returns>A <see cref="IEqualityComparer{T}"/>.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="equalityFunc"/> is null.</exception>
        public static IEqualityComparer<T> Create<T>(Func<T, T, bool> equalityFunc)
        {
            // The single-function overload leaves hashing to the comparer type. Use the
            // two-function overload when hashed collections need hash codes consistent with the
            // equality function.
            Contract.Requires(equalityFunc != null);

            return new DelegateEqualityComparer<T>(equalityFunc);
        }

        /// <summary>
        /// Creates an <see cref="IEqualityComparer{T}"/> from <see cref="Func{T, T, bool}"/> and <see cref="Func{T, int}"/> delegates.
        /// </summary>
        /// <typeparam name="T">The type to compare.</typeparam>
        /// <param name="equalityFunc">The equality function.</param>
        /// <param name="hashCodeFunc">The hash code function.</param>
        /// <returns>A <see cref="IEqualityComparer{T}"/>.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="equalityFunc"/> or <paramref name="hashCodeFunc"/> is null.</exception>
        public static IEqualityComparer<T> Create<T>(Func<T, T, bool> equalityFunc, Func<T, int> hashCodeFunc)
        {
            // Both delegates are required. The hash function must give equal codes for any two
            // values the equality function calls equal, or hash-based lookups will miss matches.
            Contract.Requires(equalityFunc != null);
            Contract.Requires(hashCodeFunc != null);

            return new DelegateEqualityComparer<T>(equalityFunc, hashCodeFunc);
        }
    }
}
