/*
 * Re-exposes the protected CollectionChanged event of ReadOnlyObservableCollection as a public
 * event by forwarding subscriptions to the base event.
 */
using System.Collections.ObjectModel;
using System.Collections.Specialized;

namespace BelreVo.Platform.Application.ICS.Core
{
	public class NotifyingReadOnlyObservableCollection<T> : ReadOnlyObservableCollection<T>
	{
		public event NotifyCollectionChangedEventHandler CollectionChanged
		{
			add
			{
				base.CollectionChanged += value;
			}

			remove
			{
				base.CollectionChanged -= value;
			}
		}

		public NotifyingReadOnlyObservableCollection(ObservableCollection<T> collection)
			: base(collection)
		{
		}
	}
}
