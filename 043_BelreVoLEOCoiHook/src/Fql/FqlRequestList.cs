/*
 * Queues formulas once each, in the order they arrive: the hash set rejects repeats and answers
 * Contains, and the list supplies the enumeration order.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.Fql
{
	internal class FqlRequestList : IEnumerable<FdsFormula>
	{
		private readonly HashSet<FdsFormula> _requests = new HashSet<FdsFormula>();
		private List<FdsFormula> _orderedRequests = new List<FdsFormula>();

		public void Add(FdsFormula request)
		{
			if (_requests.Contains(request))
			{
				return;
			}

			_requests.Add(request);
			_orderedRequests.Add(request);
		}

		public bool Contains(FdsFormula request)
		{
			return _requests.Contains(request);
		}

		public IEnumerable<FdsFormula> Clear()
		{
			// The old list is returned instead of being emptied, so callers keep the drained
			// requests while later adds go into a new list.
			List<FdsFormula> requests = _orderedRequests;
			_orderedRequests = new List<FdsFormula>();
			_requests.Clear();

			return requests;
		}

		public IEnumerator<FdsFormula> GetEnumerator()
		{
			return _orderedRequests.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}
}
