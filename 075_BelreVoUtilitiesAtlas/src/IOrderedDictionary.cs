/*
 * Joins the non-generic ordered dictionary with the generic dictionary. The `new` members hide the
 * object-typed versions, so callers get typed keys and values, index-based access and an index
 * returned from Add.
 */
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace BelreVo.Utilities.Atlas
{
	public interface IOrderedDictionary<TKey, TValue> : IOrderedDictionary, IDictionary<TKey, TValue>
	{
		new int Add(TKey key, TValue value);
		void Insert(int index, TKey key, TValue value);
		new TValue this[int index] { get; set; }
	}
}
