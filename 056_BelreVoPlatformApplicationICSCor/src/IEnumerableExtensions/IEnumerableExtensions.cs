/*
 * Extension methods over sequences that lazily drop null items or null and empty strings through
 * LINQ Where, and find the zero-based position of the first or last element matching a predicate
 * in one forward pass. Both index methods return -1 when nothing matches, which includes empty
 * input.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions
{
	public static class IEnumerableExtensions
	{
		public static IEnumerable<T> WhereNotNull<T>(this IEnumerable<T> enumerable)
		{
			// The filter is deferred and runs only when the result is enumerated. For a
			// non-nullable value type T the test is always true, so every item passes.
			return enumerable.Where(item => item != null);
		}

		public static int FirstIndexOf<T>(this IEnumerable<T> @this, Func<T, bool> predicate)
		{
			Contract.Requires(null != @this);
			Contract.Requires(null != predicate);

			int index = 0;
			foreach (T value in @this)
			{
				if (predicate(value))
				{
					// It returns at the first match and stops enumerating. For example, [3, 5, 8]
					// with x > 4 returns 1.
					return index;
				}
				// Because of checked, a sequence longer than int.MaxValue throws OverflowException
				// instead of wrapping to a negative index.
				index = checked(index + 1);
			}
			return -1;
		}

		public static int LastIndexOf<T>(this IEnumerable<T> @this, Func<T, bool> predicate)
		{
			Contract.Requires(null != @this);
			Contract.Requires(null != predicate);

			int index = 0;
			int lastIndex = -1;
			foreach (var value in @this)
			{
				if (predicate(value))
				{
					// This is overwritten on each match, so the whole sequence is read and the
					// final match wins. For example, [3, 5, 8] with x > 4 gives 2.
					lastIndex = index;
				}

				index = checked(index + 1);
			}
			return lastIndex;
		}

		/// <summary>
		/// Returns elements in the input enumerable, excluding item that are null or empty strings
		/// </summary>
		public static IEnumerable<string> ExceptNullOrEmpty(this IEnumerable<string> source)
		{
			Contract.Requires(source != null);

			// Strings that hold only whitespace are kept, because only null and "" are excluded.
			return source.Where(s => !string.IsNullOrEmpty(s));
		}
	}
}
