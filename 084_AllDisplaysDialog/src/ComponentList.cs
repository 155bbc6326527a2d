using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;


// This file contains support classes for the DataGrid
// the most significat of which is the ComponentList class

namespace AllDisplaysDialog
{
    /// <summary>
    /// Flat list of every tree node; any node property change or category change raises a Reset so
    /// the grid view refilters.
    /// </summary>
    public class ComponentList : ObservableCollection<ComponentNode>, IDisposable
    {
        AllDisplaysControl control;

        AllDisplaysControl.SearchCompleteHandler NotifySearchComplete;

        public ComponentList()
        {
            CollectionChanged += ListenForAdapterChanges;
            // Kept in a field so the same delegate instance can be unsubscribed in Dispose.
            NotifySearchComplete = () => { NotifyListChanged(null, null); };
        }

        // passing in the control is used to observe events
        // byt we could make this a part of the constructor
        public void SetControl(AllDisplaysControl ctrl)
        {
            control = ctrl;

            // all we do on these events is notify that the list has changed
            // notifying that the list has changed causes binding infrastructure
            // to refilter the display. 
            control.SearchComplete      += NotifySearchComplete;
            // Category changes refilter through this handler in addition to the DisplayRoot update
            // in the control.
            control.categoryListBox.SelectionChanged += NotifyListChanged;
        }

        // when these events are triggered we notify observers (binding filter) that the list has changed
        public void NotifyListChanged(object sender, EventArgs args)
        {
            // A Reset makes the CollectionViewSource rerun its filter over every item.
            this.OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }

        // this is just here to notify observers that the list has changed when list members change. Pretty simple.
        public void ListenForAdapterChanges(object sender, NotifyCollectionChangedEventArgs args)
        {
            if (args.OldItems != null)
            {
                foreach (ComponentNode val in args.OldItems)
                {
                    val.PropertyChanged -= NotifyListChanged;
                }
            }

            if (args.NewItems != null)
            {
                foreach (ComponentNode val in args.NewItems)
                {
                    val.PropertyChanged += NotifyListChanged;
                }
            }
        }

        #region Dispose

        private bool _disposed = false; //for IDisposable

        /// <summary>
        /// Deterministic call to clean up outstanding resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        
        /// <summary>
        /// Internal implementation of Disposable pattern
        /// </summary>
        /// <param name="disposing">
        /// False if called by finalizer..
        /// True if called by Dispose.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed)
                return;

            // Detaches from the control's events so the control does not keep this list alive; it
            // assumes SetControl was called first.
            if (disposing)
            {
                control.SearchComplete -= NotifySearchComplete;
                control.categoryListBox.SelectionChanged -= NotifyListChanged;
                this.CollectionChanged -= ListenForAdapterChanges;
            }

            _disposed = true;
        }


            #endregion

    }
}
