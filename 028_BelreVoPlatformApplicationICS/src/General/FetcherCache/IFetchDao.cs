/*
 * Fetches one value for a key, or a dictionary of values for many keys; V must have a
 * parameterless constructor.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache
{
    public interface IFetchDao<K, V> 
        where V : class, new()
    {
        V DoFetch(K key);

        IDictionary<K, V> DoFetches(IEnumerable<K> keys);

    }
}
