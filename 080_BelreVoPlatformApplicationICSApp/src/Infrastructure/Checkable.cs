using System;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// A ViewModel for a checkable value.
    /// </summary>
    /// <typeparam name="T">The checkable type</typeparam>
    public class Checkable<T> : ViewModelBase
    {
        /// <summary>
        /// Fixed at construction; only the checked state is observable.
        /// </summary>
        private readonly T _value;
        private readonly ObservableProperty<bool> _isChecked;

        /// <summary>
        /// Gets the value.
        /// </summary>
        public T Value
        {
            get { return _value; }
        }

        /// <summary>
        /// Gets or sets whether this value is checked.
        /// </summary>
        public bool IsChecked
        {
            get { return _isChecked.Value; }
            set { _isChecked.Value = value; }
        }

        /// <summary>
        /// Starts unchecked unless initiallyChecked is passed.
        /// </summary>
        public Checkable(T value, IServiceProvider services, bool initiallyChecked = false)
            : base(services)
        {
            _isChecked = CreateProperty("IsChecked", initiallyChecked);
            _value = value;
        }
    }
}
