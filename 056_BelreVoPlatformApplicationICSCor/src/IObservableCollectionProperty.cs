using System.Collections;
using System.Collections.Specialized;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// A property holding a collection that notifies about changes to its contents.
    /// </summary>
    internal interface IObservableCollectionProperty
    {
        /// <summary>
        /// Raised when the contents of the collection change.
        /// </summary>
        event NotifyCollectionChangedEventHandler CollectionChanged;

        /// <summary>
        /// Gets the underlying collection.
        /// </summary>
        /// <returns>The collection value.</returns>
        IList GetValueInternal();
    }
}
