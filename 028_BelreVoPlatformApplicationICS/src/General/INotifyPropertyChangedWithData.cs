using System;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// This pattern should be used when adding the ability for listerners to a property changed event to access additional data via the event args.
    /// </summary>
    public interface INotifyPropertyChangedWithData
    {
        /// <summary>
        /// Custom event that is used to augment objects when syncing changes between Materializer2's model and another view...
        /// </summary>
        event EventHandler<PropertyChangedWithDataEventArgs> PropertyChangedWithData;
    }

}
