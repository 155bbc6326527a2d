/*
 * Extends ObservableCollection so it can swap its whole contents, or add and remove runs of items.
 * Reset writes to the underlying list directly and raises one set of notifications at the end.
 * AddRange and RemoveRange go through the ordinary per-item methods and raise one event per item.
 */
namespace BelreVo.Platform.Application.ICS.Core {
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics.Contracts;
    using System.Collections.ObjectModel;
    using System.Collections.Specialized;


    public class BulkObservableCollection<T>: ObservableCollection<T> {

        public BulkObservableCollection() {
        }

        public BulkObservableCollection(IEnumerable<T> items)
            : base(items) {
        }

        // Unlike Clear(), we do not raise NotifyCollectionChangedAction.Reset.
        // .NET controls fail due to incorrect attempt to re-attach to new elements whose sender is null.
        // http://connect.microsoft.com/VisualStudio/feedback/details/592975/wpf-itemscontrol-bindings-attempt-to-rebound-within-an-itemcontainer-to-incorrect-source-when-usingcollectionviewsource
        public void Reset(IEnumerable<T> items) {
            // Writing to the protected Items list skips the per-item events that Clear and Add
            // would raise, so listeners learn of the change only from the three calls at the end.
            Items.Clear();
            foreach (var item in items) {
                Items.Add(item);
            }
            OnPropertyChanged(new PropertyChangedEventArgs("Count"));
            OnPropertyChanged(new PropertyChangedEventArgs("Item[]"));
            OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }

        public void AddRange(IEnumerable<T> items) {
            Contract.Requires(items != null);
            foreach (var item in items) {
                Add(item);
            }
        }

        public void RemoveRange(int index, int count) {
            Contract.Requires(index >= 0);
            Contract.Requires(count >= 0);
            Contract.Requires(Count - index >= count);
            
            // Removing from the highest index down keeps the lower indices valid: index 2 with
            // count 3 removes 4, then 3, then 2. Count 0 removes nothing.
            for (int i = index + count - 1; i >= index; i--) {
                RemoveAt(i);
            }
        }
    }
}
