/*
 * Wraps an IDictionary in a ReadOnlyDictionary view that allows reading entries but not modifying
 * them through that view.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace RtdServer
{
	public static class DictionaryHelper
	{
		public static ReadOnlyDictionary<TKey, TVal> AsReadOnly<TKey, TVal>(this IDictionary<TKey, TVal> dictionary)
		{
			return new ReadOnlyDictionary<TKey, TVal>(dictionary);
		}
	}
}
