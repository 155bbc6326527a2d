/*
 * Keeps a collection property that mirrors a source collection property element by element through
 * a transform function. Initialization waits for the source to initialize, fills this collection
 * with the transformed source items, then subscribes to the source collection's change events.
 * After that, single-item adds, removes and replaces are applied at the same index, and any other
 * change rebuilds the whole collection, so both collections stay index-aligned.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Threading.Tasks;

    public class TransformedCollectionProperty<TSource, T> : ObservableCollectionPropertyBase<T>
    {
        private readonly ObservableCollectionPropertyBase<TSource> _Source;
        private readonly Func<TSource, T> _Transform;

        public ObservableCollectionPropertyBase<TSource> Source
        {
            get { return _Source; }
        }

        protected internal TransformedCollectionProperty(string name, ObservableObject owner, ObservableCollectionPropertyBase<TSource> source, Func<TSource, T> transform)
            : base(name, owner, null)
        {
            Contract.Requires(source != null);
            Contract.Requires(transform != null);

            _Source = source;
            _Transform = transform;
        }

        internal override Task<IEnumerable<ObservableObject>> InitializeCoreAsync()
        {
            // The initialization result holds only the transformed items that are ObservableObject
            // instances; OfType filters out every other element.
            return Source.EnsureInitializedAsync()
                         .Then(() => TransferInitialValueAsync())
                         .Then(value => Tasks.FromResult((IEnumerable<ObservableObject>)value.OfType<ObservableObject>())
                    );
        }

        protected virtual Task<T[]> TransferInitialValueAsync()
        {
            // The listener is attached only after Reset fills the collection, so later index-based
            // edits land on a collection already aligned with the source.
            Reset(TransformRange(Source.Value));
            AttachSourceListener();
            return Tasks.FromResult(Value.ToArray());
        }

        protected void AttachSourceListener()
        {
            var source = Source.Value;
            // Only the collection instance the source holds right now is observed; a null source
            // value leaves no listener attached.
            if (source != null)
                source.CollectionChanged +=
                    WeakEventHandler.Wrap(Owner, (NotifyCollectionChangedEventHandler)OnSourceChanged);
        }

        private void OnSourceChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            var newCount = e.NewItems == null ? 0 : e.NewItems.Count;
            var oldCount = e.OldItems == null ? 0 : e.OldItems.Count;
            // Example: adding two items in one event gives newCount 2, so it falls through to a
            // full reset; Move and Reset actions always take that path.
            if (e.Action == NotifyCollectionChangedAction.Add && newCount == 1)
                OnSourceItemAdded(e.NewStartingIndex, (TSource) e.NewItems[0]);
            else if (e.Action == NotifyCollectionChangedAction.Remove && oldCount == 1)
                OnSourceItemRemoved(e.OldStartingIndex, (TSource) e.OldItems[0]);
            else if (e.Action == NotifyCollectionChangedAction.Replace && newCount == 1 && oldCount == 1)
                OnSourceItemReplaced(e.NewStartingIndex, (TSource) e.OldItems[0], (TSource) e.NewItems[0]);
            else
                OnSourceReset((IEnumerable<TSource>) sender);
        }

        protected virtual void OnSourceItemAdded(int index, TSource item)
        {
            Insert(index, TransformElement(item));
        }

        protected virtual void OnSourceItemRemoved(int index, TSource removed)
        {
            // The removed source item is not transformed; only its index is used.
            RemoveAt(index);
        }

        protected virtual void OnSourceItemReplaced(int index, TSource oldItem, TSource newItem)
        {
            Replace(index, TransformElement(newItem));
        }

        protected virtual void OnSourceReset(IEnumerable<TSource> values)
        {
            Reset(TransformRange(values));
        }

        protected T TransformElement(TSource value)
        {
            return _Transform(value);
        }

        protected IEnumerable<T> TransformRange(IEnumerable<TSource> values)
        {
            Contract.Requires(values != null);
            // ToList runs the transform on every element immediately, so the result is a snapshot,
            // not a query evaluated again on each enumeration.
            return values.Select(value => _Transform(value)).ToList();
        }
    }
}
