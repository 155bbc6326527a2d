/*
 * Keeps a single-valued property equal to a transform of a source property's value. The
 * constructor subscribes to the source's ValueChanged, so later source changes flow through the
 * transform into SetValue. Initialization waits for the source to initialize before copying its
 * current transformed value.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Diagnostics.Contracts;
    using System.Threading.Tasks;

    public class TransformedProperty<TSource, T> : ObservablePropertyBase<T>
    {
        readonly ObservablePropertyBase<TSource> _Source;
        readonly Func<TSource, T> _Transform;

        protected internal TransformedProperty(string name, ObservableObject owner, Func<T, T, bool> equalityComparer, ObservablePropertyBase<TSource> source, Func<TSource, T> transform)
            : base(name, owner, default(T), equalityComparer)
        {
            Contract.Requires(source != null);
            Contract.Requires(transform != null);

            _Source = source;
            _Transform = transform;
            // Subscribing here, not during initialization, means source changes are applied even
            // before InitializeCoreAsync runs.
            _Source.ValueChanged += WeakEventHandler.Wrap(owner, (EventHandler<ValueChangedEventArgs<TSource>>)OnSourceValueChanged);
        }

        public ObservablePropertyBase<TSource> Source
        {
            get { return _Source; }
        }

        public new T Value
        {
            // Exposes the value read-only through GetValue on this type.
            get { return GetValue(); }
        }

        internal override Task<IEnumerable<ObservableObject>> InitializeCoreAsync()
        {
            return
                Source.EnsureInitializedAsync().Then(() => TransferInitialValueAsync()).Then(value =>
                    {
                        // The initialization result lists the value only when it is an
                        // ObservableObject; any other value, null included, gives an empty
                        // sequence.
                        var value1 = Enumerable.Empty<ObservableObject>();
                        if (value is ObservableObject) value1 = new[] {value as ObservableObject};
                        return Tasks.FromResult(value1);
                    });
        }

        protected virtual Task<T> TransferInitialValueAsync()
        {
            SetValue(Transform(GetSourceValue()));

            return Tasks.FromResult(Value);
        }

        protected virtual void OnSourceChanged(ValueChangedEventArgs<TSource> e)
        {
            // Uses the value carried by the event instead of reading the source again.
            SetValue(Transform(e.NewValue));
        }

        protected TSource GetSourceValue()
        {
            return Source.GetValue();
        }

        protected T Transform(TSource value)
        {
            return _Transform(value);
        }

        private void OnSourceValueChanged(object sender, ValueChangedEventArgs<TSource> e)
        {
            OnSourceChanged(e);
        }
    }
}
