/*
 * Backs a collection-valued property with one internal bulk observable collection. Its read-only
 * wrapper is set once in the constructor as the property value and never replaced. Because the
 * wrapper identity stays the same, item changes are not reported as value changes. Instead, the
 * inner collection's CollectionChanged is forwarded through a weak-aware event to this property's
 * own CollectionChanged subscribers. Mutators are protected, so derived classes decide which ones
 * become public. Reads such as Count, the indexer, Contains and enumeration go straight to the
 * inner collection.
 */
using System;
using System.Collections.Specialized;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;
using System.Collections;

namespace BelreVo.Platform.Application.ICS.Core
{
	public class ObservableCollectionPropertyBase<T> : ObservablePropertyBase<NotifyingReadOnlyObservableCollection<T>>, IEnumerable<T>, INotifyCollectionChanged, IObservableCollectionProperty
	{
		public new NotifyingReadOnlyObservableCollection<T>
		Value
		{
			get
			{
				var result = GetValue();

				return result;
			}
		}

		public new T
		this[int index]
		{
			get
			{
				var item = _Value[index];

				return item;
			}
		}

		public int
		Count
		{
			get
			{
				var result = _Value.Count;

				return result;
			}
		}

		public event NotifyCollectionChangedEventHandler
		CollectionChanged
		{
			add
			{
				_CollectionChanged.Add(value);
			}

			remove
			{
				_CollectionChanged.Remove(value);
			}
		}

		protected
		ObservableCollectionPropertyBase(string name, ObservableObject owner, IEnumerable<T> initialValue)
			: base(name, owner, null, EqualityComparer<ReadOnlyObservableCollection<T>>.Default.Equals)
		{
			// A null initial value becomes an empty collection.
			_Value = new BulkObservableCollection<T>(initialValue?? Enumerable.Empty<T>());
			SetValue(new NotifyingReadOnlyObservableCollection<T>(_Value));
			// The subscription comes after SetValue, so building the initial value raises no
			// collection notification.
			_Value.CollectionChanged += this.OnCollectionChanged;
		}

		IList
		IObservableCollectionProperty.GetValueInternal()
		{
			return _Value;
		}

		void
		OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			_CollectionChanged.Invoke(this, e);
		}

		public bool
		Contains(T value)
		{
			var contains = _Value.Contains(value);

			return contains;
		}

		public int
		IndexOf(T value)
		{
			var idx = _Value.IndexOf(value);

			return idx;
		}

		public IEnumerator<T>
		GetEnumerator()
		{
			Contract.Ensures(Contract.Result<IEnumerator<T>>() != null);

			var result = _Value.GetEnumerator();

			return result;
		}

		IEnumerator
		IEnumerable.GetEnumerator()
		{
			Contract.Ensures(Contract.Result<IEnumerator>() != null);

			var result = this.GetEnumerator();

			return result;
		}

		protected void
		Add(T value)
		{
			_Value.Add(value);
		}

		protected void
		Insert(int index, T value)
		{
			_Value.Insert(index, value);
		}

		/// <summary>
		/// Assigning through the inner indexer gives subscribers a single replace change rather
		/// than a remove and then an add.
		/// </summary>
		protected void
		Replace(int index, T value)
		{
			_Value[index] = value;
		}

		protected bool
		Remove(T value)
		{
			var removed = _Value.Remove(value);

			return removed;
		}

		protected void
		RemoveAt(int index)
		{
			_Value.RemoveAt(index);
		}

		protected void
		Clear()
		{
			if (_Value.Count > 0)
			{
				_Value.Clear();
			}
		}

		protected void
		Reset(IEnumerable<T> items)
		{
			if (items == null)
			{
				throw new ArgumentNullException("items");
			}

			// An IList<T> is used directly, and any other sequence is buffered once, so that both
			// counting and indexed comparison work.
			var itemsList = (items as IList<T>) ?? items.ToList();
			Func<T, T, bool> eq = EqualityComparer<T>.Default.Equals;
			// Example: current [1,2,3] with new [1,2,3] gives false and no event. New [1,3]
			// differs in count, and new [1,4,3] differs at index 1, so both of these reset. Items
			// are compared with EqualityComparer<T>.Default.
			var mustReset =
				_Value.Count != itemsList.Count ||
				Enumerable.Range(0, _Value.Count).Any(i => !eq(_Value[i], itemsList[i]));

			if (mustReset)
			{
				_Value.Reset(itemsList);
			}
		}

		public void
		CopyTo(T[] array, int arrayIndex)
		{
			_Value.CopyTo(array, arrayIndex);
		}

		readonly BulkObservableCollection<T> _Value;
		/// <summary>
		/// The invoker calls each stored handler with the original sender and arguments.
		/// </summary>
		readonly WeakAwareEvent<NotifyCollectionChangedEventHandler, NotifyCollectionChangedEventArgs> _CollectionChanged =
			new WeakAwareEvent<NotifyCollectionChangedEventHandler, NotifyCollectionChangedEventArgs>(
				(h, s, e) =>
				{
					h(s, e);
				}
			);
	}
}
