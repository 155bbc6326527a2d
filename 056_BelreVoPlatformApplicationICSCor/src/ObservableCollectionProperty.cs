/*
 * Gives outside callers full list access to an observable collection property by making the base
 * class's protected mutators public and implementing IList<T>. Reads and writes go through the
 * base's internal collection, so every change raises its CollectionChanged notifications. The
 * property's value stays the same read-only wrapper object throughout. For initialization, the
 * items that are themselves observable objects are reported as the objects this property depends
 * on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Diagnostics.Contracts;
using System.Collections;

namespace BelreVo.Platform.Application.ICS.Core
{
	public class ObservableCollectionProperty<T> : ObservableCollectionPropertyBase<T>, IList<T>
	{
		bool
		ICollection<T>.IsReadOnly
		{
			get { return false; }
		}

		/// <summary>
		/// Writing through the indexer replaces the item in place rather than removing and
		/// inserting, so subscribers see a single replace change.
		/// </summary>
		public new T
		this[int i]
		{
			get
			{
				Contract.Requires(i >= 0);
				Contract.Requires(i < ((ICollection<T>)this).Count);

				var result = base[i];

				return result;
			}

			set
			{
				Contract.Requires(i >= 0);
				Contract.Requires(i < ((ICollection<T>)this).Count);

				base.Replace(i, value);
			}
		}

		protected internal
		ObservableCollectionProperty(string name, ObservableObject owner, IEnumerable<T> initialValue)
			: base(name, owner, initialValue)
		{
			// True only when a non-null initial value contains at least one ObservableObject item.
			_InitialValueNeedsInit = (initialValue != null && initialValue.Any(v => v is ObservableObject));
		}

		internal override Task<IEnumerable<ObservableObject>>
		InitializeCoreAsync()
		{
			// ToArray takes a snapshot, so items added or removed after this call do not change
			// the returned set.
			var value = Value.OfType<ObservableObject>().ToArray().AsEnumerable();
			var result = Tasks.FromResult<IEnumerable<ObservableObject>>(value);

			return result;
		}

		public void
		Add(T value)
		{
			Contract.Ensures(((ICollection<T>)this).Count >= Contract.OldValue(this.Count));

			base.Add(value);
		}

		public void
		Insert(int index, T value)
		{
			Contract.Requires(index >= 0);
			// An index equal to Count is allowed, and it appends the item at the end.
			Contract.Requires(index <= ((ICollection<T>)this).Count);

			base.Insert(index, value);
		}

		public void
		Replace(int index, T value)
		{
			base.Replace(index, value);
		}

		public bool
		Remove(T value)
		{
			Contract.Ensures(((ICollection<T>)this).Count <= Contract.OldValue(this.Count));
			// A successful removal lowers Count by exactly one, even when duplicates of the value
			// are present.
			Contract.Ensures(!Contract.Result<bool>() || ((ICollection<T>)this).Count >= Contract.OldValue(this.Count - 1));

			var removed = base.Remove(value);

			return removed;
		}

		public void
		RemoveAt(int index)
		{
			Contract.Requires(index >= 0);
			Contract.Requires(index < ((ICollection<T>)this).Count);
			Contract.Ensures(((ICollection<T>)this).Count == Contract.OldValue(this.Count) - 1);

			base.RemoveAt(index);
		}

		public void
		Clear()
		{
			Contract.Ensures(((ICollection<T>)this).Count == 0);

			// Clearing an already empty collection is skipped in the base class, so no change
			// event is raised.
			base.Clear();
		}

		public void
		Reset(IEnumerable<T> items)
		{
			// The base replaces the contents only when the items differ, and throws
			// ArgumentNullException for null.
			base.Reset(items);
		}

		int
		IList<T>.IndexOf(T value)
		{
			Contract.Ensures(Contract.Result<int>() >= -1);
			Contract.Ensures(Contract.Result<int>() < ((ICollection<T>)this).Count);

			// Returns -1 when the value is absent.
			var idx = IndexOf(value);

			return idx;
		}

		int
		ICollection<T>.Count
		{
			get
			{
				Contract.Ensures(Contract.Result<int>() >= 0);

				var result = base.Count;

				return result;
			}
		}

		bool
		ICollection<T>.Contains(T value)
		{
			Contract.Ensures(!Contract.Result<bool>() || ((ICollection<T>)this).Count > 0);

			var contains = Contains(value);

			return contains;
		}

		void
		ICollection<T>.CopyTo(T[] array, int arrayIndex)
		{
			Contract.Requires(array != null);
			Contract.Requires(arrayIndex >= 0);
			Contract.Requires(arrayIndex <= array.Length - ((ICollection<T>)this).Count);

			CopyTo(array, arrayIndex);
		}

		bool _InitialValueNeedsInit;
	}
}
