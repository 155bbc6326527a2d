namespace BelreVo.Platform.Application.ICS.Application.Panes
{
    using ChartApplication;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Diagnostics.Contracts;
    using System.Collections.Generic;
    using Core;

    /// <summary>
    /// Enumeration of a collection of panes based on the underlying pane manager.
    /// </summary>
    public sealed class PaneCollection : IEnumerable<PaneViewModel>, INotifyCollectionChanged, INotifyPropertyChanged
    {
        /// <summary>
        /// Read-only view over the bound collection; it exposes enumeration and change events but
        /// no way to add or remove panes.
        /// </summary>
        private readonly ObservableCollectionBase<PaneViewModel> _panes;

        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            // Handlers are attached to the wrapped collection itself, so the sender seen by
            // subscribers is that collection, not this wrapper.
            add { _panes.PropertyChanged += value; }
            remove { _panes.PropertyChanged -= value; }
        }

        /// <summary>
        /// Occurs when the collection changes.
        /// </summary>
        public event NotifyCollectionChangedEventHandler CollectionChanged
        {
            add { _panes.CollectionChanged += value; }
            remove { _panes.CollectionChanged -= value; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PaneCollection"/> class.
        /// </summary>
        public PaneCollection(ObservableCollectionBase<PaneViewModel> panes)
        {
            // The wrapper never replaces the collection, so a null here would fail on every later
            // enumeration or event subscription.
            Contract.Requires(panes != null);

            _panes = panes;
        }

        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        public IEnumerator<PaneViewModel> GetEnumerator()
        {
            // Enumerates the live collection, so it sees replacements made through the pane
            // manager's reset.
            var result = _panes.GetEnumerator();

            Contract.Ensures(result != null);

            return result;
        }

        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            var result = GetEnumerator();

            // This postcondition sits after the result is computed; Code Contracts rewriting still
            // checks it at method exit.
            Contract.Ensures(result != null);

            return result;
        }
    }
}
