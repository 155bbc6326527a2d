/*
 * Keeps a read-only list of transformed elements in step with an observable source collection. The
 * static factory builds two delegates over the source and hands them to the generic collection:
 * one produces the transformed element at an index, the other the whole transformed sequence. The
 * constructor fills the list from the full sequence and then subscribes to the source's change
 * events. Each later event becomes a single insert, removal, move or replacement when it names one
 * item at a known index, and a full rebuild otherwise. Dispose detaches the subscription.
 */
namespace BelreVo.Platform.Application.ICS.Core {

    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Diagnostics.Contracts;
    using System.Linq;


    public static class BoundCollection {

        public static BoundCollection<TTargetElement> Create<TSourceCollection, TSourceElement, TTargetElement>(TSourceCollection source, Func<TSourceElement, TTargetElement> transform) where TSourceCollection: IEnumerable<TSourceElement>, INotifyCollectionChanged {
            Contract.Requires(source != null);
            Contract.Requires(transform != null);

            // Runs after the source has changed, so index i refers to the source's current
            // contents. An IList uses its indexer; any other enumerable is walked, which costs i
            // steps per lookup.
            Func<int, TSourceElement> elementAt = i => {
                var list = source as IList<TSourceElement>;
                if (list != null) {
                    return list[i];
                } else {
                    return source.Skip(i).First();
                }
            };

            Func<int, TTargetElement> generate = i => transform(elementAt(i));
            // Select is lazy, so the sequence is enumerated only when Items.Reset consumes it, and
            // every rebuild calls transform once per current source element.
            Func<IEnumerable<TTargetElement>> generateAll = () => source.Select(transform);

            return new BoundCollection<TTargetElement>(source, generate, generateAll);
        }
    }

    public class BoundCollection<T>: ObservableCollectionBase<T>, IDisposable {

        private INotifyCollectionChanged _source;
        private Func<int, T> _generate;
        private Func<IEnumerable<T>> _generateAll;
        private bool _isDisposed;

        internal BoundCollection(INotifyCollectionChanged source, Func<int, T> generate, Func<IEnumerable<T>> generateAll) {
            Contract.Requires(source != null);
            Contract.Requires(generate != null);
            Contract.Requires(generateAll != null);

            _source = source;
            _generate = generate;
            _generateAll = generateAll;

            // Filling before subscribing means the incremental paths below start from a list that
            // matches the source index for index.
            Items.Reset(GenerateList());
            _source.CollectionChanged += OnSourceCollectionChanged;
        }

        /// <summary>
        /// Dispose(false) does nothing here, so finalization only marks the object; the source's
        /// handler is removed only by an explicit Dispose.
        /// </summary>
        ~BoundCollection() {
            if (!_isDisposed) {
                _isDisposed = true;
                Dispose(false);
            }
        }

        public void Dispose() {
            if (!_isDisposed) {
                _isDisposed = true;
                Dispose(true);
                GC.SuppressFinalize(this);
            }
        }

        /// <summary>
        /// After this runs _source is null, and the _isDisposed guard in both callers keeps it from
        /// running twice.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (disposing) {
                _source.CollectionChanged -= OnSourceCollectionChanged;
                _source = null;
                _generate = null;
                _generateAll = null;
            }
        }

        private T GenerateElement(int index) {
            return _generate(index);
        }

        private IEnumerable<T> GenerateList() {
            return _generateAll();
        }

        /// <summary>
        /// The incremental paths assume this list mirrors the source position for position.
        /// Example: a one-item Add at NewStartingIndex 3 inserts transform(source[3]) at 3; a
        /// two-item Add, or one without an index (-1), rebuilds everything.
        /// </summary>
        private void OnSourceCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) {
            switch (e.Action) {
                case NotifyCollectionChangedAction.Add:
                    if (e.NewItems.Count > 1 || e.NewStartingIndex == -1) {
                        Items.Reset(GenerateList());
                    } else {
                        Items.Insert(e.NewStartingIndex, GenerateElement(e.NewStartingIndex));
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    if (e.OldItems.Count > 1 || e.OldStartingIndex == -1) {
                        Items.Reset(GenerateList());
                    } else {
                        // Removal needs no transform call; the element at the old index is simply
                        // dropped.
                        Items.RemoveAt(e.OldStartingIndex);
                    }
                    break;
                case NotifyCollectionChangedAction.Move:
                    if (e.NewItems.Count > 1) {
                        Items.Reset(GenerateList());
                    } else {
                        Items.Move(e.OldStartingIndex, e.NewStartingIndex);
                    }
                    break;
                case NotifyCollectionChangedAction.Replace:
                    if (e.NewItems.Count > 1 || e.NewStartingIndex == -1 || e.OldStartingIndex == -1) {
                        Items.Reset(GenerateList());
                    } else {
                        // Replace calls transform again on the new source element at that index
                        // rather than using the event's item lists.
                        Items[e.NewStartingIndex] = GenerateElement(e.NewStartingIndex);
                    }
                    break;
                case NotifyCollectionChangedAction.Reset:
                    Items.Reset(GenerateList());
                    break;
            }
        }
    }
}
