using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Utility methods for working with dictionaries.
    /// </summary>
    public static class DictionaryExtensions
    {
        /// <summary>
        /// Attempts to perform a reverse index lookup to find the key based on its value, returning true if successful (basically a reverse index)
        /// </summary>
        /// <seealso cref="ReverseLookup{TK,TV}"/>
        public static bool TryReverseLookup<TK, TV>(this IDictionary<TK, TV> dictionary, TV value, out TK key)
        {
            // Linear in the dictionary size; when several keys share the value, the first in
            // enumeration order wins, which is not guaranteed for every dictionary type.
            foreach (var temp in dictionary.Where(e => e.Value.Equals(value)))
            {
                key = temp.Key;
                return true;
            }

            key = default(TK);
            return false;
        }

        /// <summary>
        /// Performs a reverse lookup to find a key based on its value.  Throws if the key can't be found (basically a reverse index)
        /// </summary>
        /// <seealso cref="TryReverseLookup{TK,TV}"/>
        /// <exception cref="System.Collections.Generic.KeyNotFoundException"/>
        public static TK ReverseLookup<TK, TV>(this IDictionary<TK, TV> dictionary, TV value)
        {
            TK key;
            if (dictionary.TryReverseLookup(value, out key))
            {
                return key;
            }

            // Thrown when no value matches, including for an empty dictionary.
            throw new KeyNotFoundException();
        }

        /// <summary>
        /// Checks that all pairs in subDict are also present in superDict.
        /// </summary>
        /// <remarks>
        /// This is not equivalent to subDict.Keys.IsSubsetOf(superDict.Keys)
        /// because it compares the values on pairs present in both collections
        /// using Equals.
        /// </remarks>
        public static bool IsSubSetOf<TK, TV>(this IDictionary<TK, TV> subDict, IDictionary<TK, TV> superDict)
        {
            // Pairs are compared with the stored value's Equals, so a null value in superDict for
            // a shared key throws; an empty subDict is always a subset.
            return subDict.All(pair => superDict.ContainsKey(pair.Key) && superDict[pair.Key].Equals(pair.Value));
        }

        /// <summary>
        /// Returns a new dictionary which contains all the key/value pairs of the source minus any pairs where the key is found in the set of keys to ignore.
        /// </summary>
        /// <typeparam name="TK">the type of key</typeparam>
        /// <typeparam name="TV">the type of value</typeparam>
        /// <param name="sourceSet">the dictionary to filter</param>
        /// <param name="keysToIgnore">the set of keys not to carry over into the new dictionaryx</param>
        /// <returns>the new dictionary</returns>
        public static IDictionary<TK, TV> ExceptKeys<TK, TV>(this IDictionary<TK, TV> sourceSet, IEnumerable<TK> keysToIgnore)
        {
            Contract.Requires(sourceSet != null);
            Contract.Requires(keysToIgnore != null);
            // Building a set makes each key check constant time and tolerates duplicate keys to
            // ignore.
            var keyRing = new HashSet<TK>(keysToIgnore);
            // The result is a new Dictionary with the default key comparer, not the comparer of
            // sourceSet.
            return sourceSet.Where(tuple => !keyRing.Contains(tuple.Key)).ToDictionary(tuple => tuple.Key, tuple => tuple.Value);
        }

        /// <summary>
        /// Adds a key to the dictionary if it doesn't already exist.
        /// </summary>
        public static void AddIfKeyIsMissing<TK, TV>(this IDictionary<TK, TV> dictionary, TK key, TV value)
        {
            if (dictionary.ContainsKey(key))
            {
                return;
            }

            // Indexer rather than Add, although the ContainsKey check already rules out a
            // duplicate key.
            dictionary[key] = value;
        }

        /// <summary>
        /// Adds the specified key and value to the dictionary if key doesn't already exist.
        /// </summary>
        /// <typeparam name="TKey">The key type for the IDictionary.</typeparam>
        /// <typeparam name="TValue">The value type for the IDictionary.</typeparam>
        /// <param name="dictionary">The IDictionary to add the key, value pair to if key doesn't already exist.</param>
        /// <param name="key">The key to check for and possibly add.</param>
        /// <param name="valueFactory">
        /// The value to add to the dictionary.
        /// A  delegate called only when the value needs to be created and result is assigned to dictionary.</param>
        /// <returns>The value from dictionary if found otherwise, the newly added value.</returns>
        public static TValue GetOrAdd<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key, System.Func<TKey, TValue> valueFactory)
        {
            Contract.Requires(dictionary != null);
            Contract.Requires(!ReferenceEquals(key, null));
            Contract.Requires(valueFactory != null);

            TValue value;
            if (dictionary.TryGetValue(key, out value))
            {
                return value;
            }

            // The factory runs only on a miss; if it throws, nothing is added.
            value = valueFactory(key);
            dictionary[key] = value;
            return value;
        }
    }
}
