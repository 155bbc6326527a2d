/*
 * Read-only observable collection whose contents live in an inner BulkObservableCollection.
 * Derived classes change the contents through the protected Items property. The inner collection's
 * collection and property events are re-raised from this object, so listeners see it as the
 * sender. The event arguments, indices included, are passed on unchanged.
 */
namespace BelreVo.Platform.Application.ICS.Core {

    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Diagnostics.Contracts;

    using log4net;

    using PropertyChangedEventArgs = System.ComponentModel.PropertyChangedEventArgs;


    public class ObservableCollectionBase<T>: ObservableBase, IEnumerable<T>, INotifyCollectionChanged {

        private static readonly ILog Log = LogManager.GetLogger(typeof(ObservableCollectionBase<>));

        /// <summary>
        /// The lambda invokes one stored handler with the given sender and arguments.
        /// </summary>
        private readonly WeakAwareEvent<NotifyCollectionChangedEventHandler, NotifyCollectionChangedEventArgs> _collectionChanged =
            new WeakAwareEvent<NotifyCollectionChangedEventHandler, NotifyCollectionChangedEventArgs>((c, s, e) => c(s, e));

        private readonly BulkObservableCollection<T> _items;


        public ObservableCollectionBase() {
            _items = new BulkObservableCollection<T>();
            _items.CollectionChanged += OnWrappedCollectionChanged;
            ((System.ComponentModel.INotifyPropertyChanged)_items).PropertyChanged += OnWrappedCollectionPropertyChanged;
        }


        public event NotifyCollectionChangedEventHandler CollectionChanged {
            add {
                _collectionChanged.Add(value);
            }
            remove {
                _collectionChanged.Remove(value);
            }
        }

        public int Count {
            get {
                Contract.Ensures(Contract.Result<int>() >= 0);
                return _items.Count;
            }
        }

        /// <summary>
        /// The indexer is get-only, so outside callers cannot replace elements; derived classes
        /// write through Items.
        /// </summary>
        public T this[int index] {
            get {
                Contract.Requires(index >= 0 && index < Count);
                return _items[index];
            }
        }

        protected BulkObservableCollection<T> Items {
            get {
                Contract.Ensures(Contract.Result<BulkObservableCollection<T>>() != null);
                return _items;
            }
        }


        [Pure]
        public bool Contains(T item) {
            return Items.Contains(item);
        }

        [Pure]
        public int IndexOf(T item) {
            return Items.IndexOf(item);
        }

        private void OnWrappedCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) {
            // The same arguments object is passed on, and its indices stay correct because this
            // collection holds exactly the inner collection's elements.
            OnCollectionChanged(e);
        }

        private void OnWrappedCollectionPropertyChanged(object sender, PropertyChangedEventArgs e) {
            // Goes through ObservableBase's virtual OnPropertyChanged, so the forwarded
            // notification is logged and raised with this object as sender.
            OnPropertyChanged(e);
        }

        protected virtual void OnCollectionChanged(NotifyCollectionChangedEventArgs e) {
            Contract.Requires(e != null);
            
            _collectionChanged.Invoke(this, e);
        }

        public IEnumerator<T> GetEnumerator() {
            Contract.Ensures(Contract.Result<IEnumerator<T>>() != null);
            // Hands out the inner list's enumerator, so changing the contents during enumeration
            // makes its next MoveNext throw InvalidOperationException.
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() {
            Contract.Ensures(Contract.Result<IEnumerator>() != null);
            return GetEnumerator();
        }
    }
}
