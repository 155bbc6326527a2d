using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// The <see cref="BoundSynchronousProperty{T}"/> is an Observable property intended to 
    /// be used with edit fields on the UI.  Changing the Value property on the view will
    /// set the wrapped propeties with initial value and wrap the internal Value of the 
    /// edit fields to match the wrapped property.
    /// </summary>
    public abstract class BoundSynchronousProperty : BelreVo.Platform.Application.ICS.Core.ObservableObject
    {
        /// <summary>
        /// Creates an instance of the <see cref="BoundSynchronousProperty{T}"/> from
        /// a <see cref="BoundProperty{T}"/>
        /// </summary>
        public static BoundSynchronousProperty<T> Create<T>(
            BelreVo.Platform.Application.ICS.Core.BoundProperty<T> property,
            Action<T> modelSetter)
        {
            return new BoundSynchronousProperty<T>(property, modelSetter, property.Value);
        }

        /// <summary>
        /// Creates an instance of the <see cref="BoundSynchronousProperty{T}"/> from
        /// a <see cref="TransformedProperty{T0,T1}"/>
        /// </summary>
        public static BoundSynchronousProperty<T1> Create<T0, T1>(
            BelreVo.Platform.Application.ICS.Core.TransformedProperty<T0, T1> property,
            Action<T1> modelSetter)
        {
            return new BoundSynchronousProperty<T1>(property, modelSetter, property.Value);
        }

        /// <summary>
        /// Creates an instance of the <see cref="BoundSynchronousProperty{T}"/> from
        /// a <see cref="ComputedProperty{T}"/>
        /// </summary>
        public static BoundSynchronousProperty<T> Create<T>(
            BelreVo.Platform.Application.ICS.Core.ComputedProperty<T> property,
            Action<T> modelSetter)
        {
            return new BoundSynchronousProperty<T>(property, modelSetter, property.Value);
        }
    }

    /// <summary>
    /// An observable property intended to be used with edit fields that update
    /// a source synchronously.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class BoundSynchronousProperty<T> : BoundSynchronousProperty
    {
        /// <summary>
        /// Local copy shown to the view; the source property updates it but is never written back
        /// through it.
        /// </summary>
        private readonly BelreVo.Platform.Application.ICS.Core.ObservableProperty<T> _value;
        private readonly Action<T> _modelSetter;

        public T Value
        {
            get { return _value.Value; }
            set
            {
                // Compared before assignment so the model setter runs only on a real change, e.g.
                // retyping the same value calls nothing.
                var update = !(object.Equals(_value.Value, value));
                _value.Value = value;

                if (update)
                {
                    _modelSetter(value);
                }
            }
        }

        private void OnSourcePropertyChanged(object source, BelreVo.Platform.Application.ICS.Core.ValueChangedEventArgs<T> args)
        {
            // Source changes update only the local copy and skip the model setter, so the value
            // does not bounce back to the model.
            _value.Value = args.NewValue;
        }

        public BoundSynchronousProperty(
            BelreVo.Platform.Application.ICS.Core.ObservablePropertyBase<T> property,
            Action<T> modelSetter,
            T initialValue)
        {
            Contract.Requires(null != property, "null != property");
            Contract.Requires(null != modelSetter, "null != modelSetter");

            _value = CreateProperty("Value", initialValue);
            _modelSetter = modelSetter;
            // The source holds this handler, so this object lives as long as the source does.
            property.ValueChanged += OnSourcePropertyChanged;
        }
    }
}
