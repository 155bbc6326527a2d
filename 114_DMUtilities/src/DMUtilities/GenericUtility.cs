using System;
using System.Collections.Generic;

namespace DMUtilities
{
    public static class GenericUtility
    {
        /// <summary>
        /// Creates a dictionary where the key is not case sensitive.
        ///
        /// NOTE: Enumerating over this dictionary's keys will give the original key used to store
        /// the object. The key casing that was used in <see cref="IDictionary{TKey, TValue}.Add(TKey, TValue)"/>
        /// cannot be changed once it is added to the dictionary.
        ///
        /// EXAMPLE:
        /// var sanityCheckDict = GenericUtility.CreateCaseInsensitiveDictionary&lt;int&gt;();
        /// sanityCheckDict.Add("DM1", 1);
        /// sanityCheckDict.Add("LS1", 2);
        ///
        /// // Output: sanityCheckDict[DM1] = 1
        /// Console.WriteLine($"sanityCheckDict[DM1] = {sanityCheckDict["DM1"]}");
        ///
        /// // Output: sanityCheckDict[dm1] = 1
        /// Console.WriteLine($"sanityCheckDict[dm1] = {sanityCheckDict["dm1"]}");
        ///
        /// // Output: threw argument exception
        /// try
        /// {
        ///     sanityCheckDict.Add("dm1", 5);
        /// }
        /// catch (ArgumentException)
        /// {
        ///     Console.WriteLine("Threw ArgumentException (trying to add a pair with a pre-existing key)");
        /// }
        /// </summary>
        public static Dictionary<string, T> CreateCaseInsensitiveDictionary<T>() => new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);
    }
}
