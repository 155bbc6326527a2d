/*
 * Carries the old and new value of a change as an immutable pair, both set once in the constructor
 * and exposed only through getters.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;

    public class ValueChangedEventArgs<T> : EventArgs
    {
        public T OldValue
        {
            get { return _OldValue; }
        }
        private readonly T _OldValue;

        public T NewValue
        {
            get { return _NewValue; }
        }
        private readonly T _NewValue;

        public ValueChangedEventArgs(T oldValue, T newValue)
        {
            _OldValue = oldValue;
            _NewValue = newValue;
        }
    }
}
