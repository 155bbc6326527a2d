using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// Vestigial specialization of <see cref="ValueChangedEventArgs{T}"/> that is specialized to
    /// return an <see cref="IdentifierCollection"/> as its value type.
    /// </summary>
    public class IdentifiersChangedEventArgs : ValueChangedEventArgs<IdentifierCollection>
    {
        /// <summary>
        /// The source is read only, like the old and new values passed to the base class.
        /// </summary>
        private readonly IdentifiersChangedSource _Source;

        /// <summary>
        /// The source of the change of identifiers.
        /// </summary>
        public IdentifiersChangedSource Source { get { return _Source; } }

        /// <summary>
        /// Constructs a vestigial event arguments instance.
        /// </summary>
        /// <param name="oldValue">The old value.</param>
        /// <param name="newValue">The new value.</param>
        /// <param name="source">The source of the change.</param>
        public IdentifiersChangedEventArgs(IdentifierCollection oldValue, IdentifierCollection newValue, IdentifiersChangedSource source)
            : base(oldValue, newValue)
        {
            // The source is stored exactly as given; no check is made on its value.
            _Source = source;
        }
    }
}
