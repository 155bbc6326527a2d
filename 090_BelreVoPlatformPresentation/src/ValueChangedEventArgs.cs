/*
 * Routed event arguments reporting a decimal value change, holding the old and new values fixed at
 * construction together with the routed event and its source.
 */
using System.Windows;

namespace BelreVo.Platform.Presentation
{
    public class ValueChangedEventArgs : RoutedEventArgs
    {
        private readonly decimal _oldValue;
        private readonly decimal _newValue;

        public ValueChangedEventArgs(RoutedEvent routedEvent, object source, decimal oldValue, decimal newValue)
            : base(routedEvent, source)
        {
            _newValue = newValue;
            _oldValue = oldValue;
        }

        public decimal OldValue { get { return _oldValue; } }

        public decimal NewValue { get { return _newValue; } }
    }
}
