/*
 * A Hashtable that adds a key only when it is absent and reports whether it did.
 */
using System.Collections;

namespace EvtaTra.Models;

public class SafeHashtable : Hashtable
{
	public bool AddOrIgnoreIfExists(object key, object value)
	{
		if (ContainsKey(key)) return false;

		Add(key, value);
		return true;
	}
}
