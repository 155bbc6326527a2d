using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Comparer that uses a Comparison delegate for comparison logic
    /// </summary>
    /// <typeparam name="T">Type of object for comparing</typeparam>
    /// <example>
    /// var comparer = new ComparisonComparer&lt;int&gt;((int x, int y) => x - y);
    /// </example>
    public class ComparisonComparer<T> : IComparer<T>, IComparer
    {
        /// <summary>
        /// Comparison delegate that is used for logic
        /// </summary>
        private readonly System.Comparison<T> _Comparsion;

        /// <summary>
        /// CTor
        /// </summary>
        /// <param name="comparison">delegate to use for comparison logic</param>
        public ComparisonComparer(System.Comparison<T> comparison)
        {
            Contract.Requires(comparison != null);
            _Comparsion = comparison;
        }

        /// <summary>
        /// Casting version of Compare for non-generic IComparer.Compare
        /// </summary>
        /// <param name="x">left object</param>
        /// <param name="y">right object</param>
        /// <returns>comparison result</returns>
        public int Compare(object x, object y)
        {
            // The cast throws InvalidCastException for objects not of type T; null passes through
            // only when T allows null.
            return _Comparsion((T)x, (T)y);
        }

        /// <summary>
        /// Compare wrapper for IComparer.Compare
        /// </summary>
        /// <param name="x">left object</param>
        /// <param name="y">right object</param>
        /// <returns>comparison result</returns>
        public int Compare(T x, T y)
        {
            // Both overloads share one delegate, so generic and non-generic callers always get the
            // same ordering.
            return _Comparsion(x, y);
        }
    }
}
