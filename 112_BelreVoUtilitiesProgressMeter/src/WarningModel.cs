/*
 * Warning list for data binding, backed by a stack so enumeration lists the newest warning first;
 * each addition raises a Reset notification, so bound views reload the whole list.
 */
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace BelreVo.Utilities.ProgressMeter
{
	public class WarningModel : INotifyCollectionChanged, IEnumerable
	{
		private readonly Stack<string> _warnings = new Stack<string>();

		public void AddWarning(string warning)
		{
			_warnings.Push(warning);
			OnNotifyCollectionChanged();
		}

		public event NotifyCollectionChangedEventHandler CollectionChanged;

		public void OnNotifyCollectionChanged()
		{
			CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
		}

		public IEnumerator GetEnumerator()
		{
			return _warnings.GetEnumerator();
		}
	}
}
