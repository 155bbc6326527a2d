using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.Core.Collections;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Useful tools for collections, sets, sequences, what have you.
    /// </summary>
    public static class CollectionExtensions
    {
        /// <summary>
        /// Append a single value to an enumerable set.
        /// </summary>
        /// <typeparam name="T">The type to be returned</typeparam>
        /// <param name="enumerable">The set being appended to</param>
        /// <param name="t">The value being appended to the enumerable set</param>
        /// <returns>The original set appended to with the new value</returns>
        public static IEnumerable<T> Append<T>(this IEnumerable<T> enumerable, T t)
        {
            Contract.Requires(enumerable != null);
            // The result is lazy, so the source is enumerated only when the caller iterates it,
            // and again on every iteration.
            return enumerable.Concat(SingletonEnumerable.Create(t));
        }

        /// <summary>
        /// Invokes the specified delegate on each element of a collection.
        /// </summary>
        /// <remarks>
        /// Unlike the LINQ "Select" extension which does deferred execution, this will actually do the work, like the Array.ForEach extension in .NET 2.0
        /// </remarks>
        /// <typeparam name="T">The type of element contained in the enumerable</typeparam>
        /// <param name="e">The enumerable containing elements to act on</param>
        /// <param name="action">The delegate to invoke on each element</param>
        public static void ForEach<T>(this IEnumerable<T> e, Action<T> action)
        {
            Contract.Requires(e != null);
            Contract.Requires(action != null);
            // Runs eagerly and in order; an exception from the action stops the loop and leaves
            // earlier elements already processed.
            foreach (T t in e)
            {
                action(t);
            }
        }

        /// <summary>
        /// Flattens a 2 dimensional, grouped, collection into a single-dimensional collection.
        /// </summary>
        /// <typeparam name="T">The type of value contained in the collection</typeparam>
        /// <param name="e">The collection being flattened</param>
        /// <returns>A flattened, single-dimensional collection</returns>
        /// <example>
        /// IEnumerable{IEnumerable{int}} intSet = new[] { new[] { 1, 2 }, new[] { 3, 4 } };
        /// IEnumerable{int} flatSet = intSet.Flatten(); // { 1, 2, 3, 4 }
        /// </example>
        public static IEnumerable<T> Flatten<T>(this IEnumerable<IEnumerable<T>> e)
        {
            Contract.Requires(e != null);
            // The split keeps the contract check outside the iterator, so it runs at call time
            // instead of being deferred until the first MoveNext.
            return FlattenImpl(e);
        }

        private static IEnumerable<T> FlattenImpl<T>(IEnumerable<IEnumerable<T>> e)
        {
            foreach (IEnumerable<T> r in e)
            {
                // A null inner sequence throws only when iteration reaches it, not when Flatten is
                // called.
                foreach (T b in r)
                {
                    yield return b;
                }
            }
        }

        /// <summary>
        /// Returns the first element of a sequence, or the specified default value if the sequence is empty.
        /// </summary>
        /// <typeparam name="TSource">The type of the elements of source.</typeparam>
        /// <param name="source">An System.Collections.Generic.IEnumerable`1 to return an element from.</param>
        /// <param name="defaultValue">The value to return if the sequence is empty.</param>
        public static TSource FirstOrDefault<TSource>(this IEnumerable<TSource> source, TSource defaultValue)
        {
            Contract.Requires(source != null);
            // Returns on the first element, so an infinite sequence is safe here; an empty one
            // yields defaultValue, which may differ from default(TSource).
            foreach (var element in source)
            {
                return element;
            }

            return defaultValue;
        }

        /// <summary>
        /// Removes all elements where the delegate returns true
        /// </summary>
        /// <typeparam name="T">The element type being iterated on</typeparam>
        /// <param name="c">The collection being iterated on</param>
        /// <param name="predicate">The delegate returning true/false for each element in the collection</param>
        public static void RemoveWhere<T>(this ICollection<T> c, Func<T, bool> predicate)
        {
            Contract.Requires(c != null);
            Contract.Requires(predicate != null);
            List<T> itemsToRemove = null;
            // Matches are collected first because removing from c while enumerating it would
            // invalidate the enumerator.
            foreach (T t in c)
            {
                if (predicate(t))
                {
                    if (itemsToRemove == null)
                    {
                        itemsToRemove = new List<T>();
                    }

                    itemsToRemove.Add(t);
                }
            }
            if (itemsToRemove != null)
            {
                foreach (T t in itemsToRemove)
                {
                    // Remove takes out one equal element per call, so duplicates that all matched
                    // are each removed once per occurrence collected.
                    c.Remove(t);
                }
            }
        }

        /// <summary>
        /// Sorts the elements of a sequence in ascending order. Use a custom comparison delegate to compare elements.
        /// </summary>
        public static IOrderedEnumerable<T> OrderBy<T>(this IEnumerable<T> e, Func<T, T, int> comparison)
        {
            Contract.Requires(e != null);
            Contract.Requires(comparison != null);
            // The sort is stable, as with LINQ OrderBy, so elements comparing equal keep their
            // source order.
            return e.OrderBy(x => x, new ComparisonComparer<T>((x, y) => comparison(x, y)));
        }

        /// <summary>
        /// Sorts the elements of a sequence in descending order. Use a custom comparison delegate to compare elements.
        /// </summary>
        public static IOrderedEnumerable<T> OrderByDescending<T>(this IEnumerable<T> e, Func<T, T, int> comparison)
        {
            Contract.Requires(e != null);
            Contract.Requires(comparison != null);
            // Descending reverses the comparison result, not the source order; equal elements
            // still keep their source order.
            return e.OrderByDescending(x => x, new ComparisonComparer<T>((x, y) => comparison(x, y)));
        }

        /// <summary>
        /// Exports the last n elements of an input collection into a new collection.  Exceptions will be thrown if count &lt; 0 or if count &gt; input.count
        /// </summary>
        public static IEnumerable<T> TakeLast<T>(this Collection<T> input, int count)
        {
            Contract.Requires(input != null);
            Contract.Requires(input.Count >= count);
            Contract.Requires(count >= 0);

            //do the allocation before checked enter the checked part of the code
            var results = new T[count];

            // Example: with size 5 and count 2 the loop copies indexes 3 and 4; count 0 returns an
            // empty array.
            var size = input.Count;
            // Overflow in the index arithmetic throws OverflowException instead of wrapping to a
            // wrong index.
            checked
            {
                for (int i = 0; i < count; i++)
                {
                    results[i] = input[i + size - count];
                }
            }

            return results;
        }
    }
}
