/*
 * Base types for a named property owned by an ObservableObject. The non-generic class holds the
 * name, the owner, an initialization task and flag, and an untyped change event. InitializeAsync
 * runs the overridable InitializeCoreAsync and then either completes directly or passes its
 * completion source to InitializationGraph.FinalInitialize along with the objects the core step
 * returned. The generic class stores the value. On each SetValue that its equality function
 * reports as a change, it raises the untyped event and then a typed event carrying the old and new
 * values.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;


namespace BelreVo.Platform.Application.ICS.Core
{
    public abstract class ObservablePropertyBase
    {
        private readonly string _Name;
        private readonly ObservableObject _Owner;
        private readonly WeakAwareEvent<PropertyChangedEventArgs> _ValueChanged;
        private Task _InitializationTask;
        private int _IsInitialized;


        public abstract Type Type { get; }


        public string Name { get { return _Name; } }
        public ObservableObject Owner { get { return _Owner; } }

        public bool IsInitialized 
        { 
            get { return _IsInitialized != 0; }
            // Interlocked.Exchange makes the store atomic and visible across threads. The getter
            // reads 0 as false and any other value as true.
            internal set { Interlocked.Exchange(ref _IsInitialized, value ? 1 : 0); }
        }


        public event EventHandler<PropertyChangedEventArgs> ValueChanged
        {
            add { _ValueChanged.Add(value); }
            remove { _ValueChanged.Remove(value); }
        }


        protected ObservablePropertyBase(string name, ObservableObject owner)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(owner, "owner");

            _ValueChanged = new WeakAwareEvent<PropertyChangedEventArgs>();
            _Name = name;
            _Owner = owner;
        }


        internal Task InitializeAsync()
        {
            var initTcs = new TaskCompletionSource<object>();
            var initTask = initTcs.Task;
            // The task must be stored before the clearing continuation below is attached. When the
            // core task has already finished, both continuations run inline, and storing the task
            // afterwards would leave a completed task in the field.
            _InitializationTask = initTask;

            // Runs when the core step finishes; if it faults or is canceled that outcome is passed
            // on to the returned task.
            InitializeCoreAsync().ContinueWith(t =>
            {
                if (t.IsFaulted)
                {
                    // InnerExceptions is passed instead of the AggregateException itself, so the
                    // returned task wraps the original errors once rather than twice.
                    initTcs.SetException(t.Exception.InnerExceptions);
                    return;
                }
                if (t.IsCanceled)
                {
                    initTcs.SetCanceled();
                    return;
                }
                // t.Result is the set of objects the core step returned, such as an
                // ObservableObject held as the value. FinalInitialize receives initTcs and takes
                // over completing it only when InitializationGraph reports that this is needed.
                if (InitializationGraph.NeedsFinalInitialize(this, t.Result))
                {
                    InitializationGraph.FinalInitialize(initTcs, this, t.Result);
                }
                else
                {
                    // The flag is set before SetResult, so code resuming from the task already
                    // sees IsInitialized as true.
                    IsInitialized = true;
                    initTcs.SetResult(null);
                }
            },
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);

            // Drops the task once it succeeds so it is not held afterwards; from then on callers
            // rely on IsInitialized. A faulted or canceled task is kept for EnsureInitializedAsync.
            initTask.ContinueWith(_ => _InitializationTask = null,
                CancellationToken.None,
                TaskContinuationOptions.OnlyOnRanToCompletion | TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);

            return initTask;
        }

        internal virtual Task<IEnumerable<ObservableObject>> InitializeCoreAsync()
        {
            // By default there are no dependent objects to report.
            return Tasks.FromResult(Enumerable.Empty<ObservableObject>());
        }


        public Task EnsureInitializedAsync()
        {
            var initTask = _InitializationTask; //Capture since a race condition may occur after IsInitialized check otherwise.
            // Once initialized, returns Tasks.NoOp. Otherwise it returns the captured task, which
            // still carries the fault or cancellation if initialization failed.
            return IsInitialized ? Tasks.NoOp : initTask;
        }

        protected virtual void OnValueChanged(PropertyChangedEventArgs e)
        {
            _ValueChanged.Invoke(this, e);
        }
    }


    public class ObservablePropertyBase<T> : ObservablePropertyBase
    {
        private T _Value;
        /// <summary>
        /// Called as (newValue, currentValue); a result of true means no change.
        /// </summary>
        private readonly Func<T, T, bool> _AreEqual;
        private readonly WeakAwareEvent<ValueChangedEventArgs<T>> _ValueChanged;


        public sealed override Type Type { get { return typeof(T); } }


        public event EventHandler<ValueChangedEventArgs<T>> ValueChanged
        {
            add { _ValueChanged.Add(value); }
            remove { _ValueChanged.Remove(value); }
        }


        protected ObservablePropertyBase(string name, ObservableObject owner, T initialValue, Func<T, T, bool> equalityComparer)
            : base(name, owner)
        {
            Requires.NotNull(equalityComparer, "equalityComparer");

            _ValueChanged = new WeakAwareEvent<ValueChangedEventArgs<T>>();
            _AreEqual = equalityComparer;
            _Value = initialValue;
        }


        protected internal T GetValue()
        {
            return _Value;
        }

        protected internal void SetValue(T newValue)
        {
            // With the default comparer, setting 5 over 5 does nothing, while setting 6 raises
            // events with old value 5 and new value 6. The value is stored before the events fire,
            // so handlers that call GetValue see the new value.
            if (!_AreEqual(newValue, _Value))
            {
                var oldValue = _Value;
                _Value = newValue;
                OnValueChanged(oldValue, _Value);
            }
        }


        /// <summary>
        /// The untyped event fires first with the property's Name, then the typed one. An override
        /// that skips this base call suppresses both events, including the owner's
        /// OnPropertyChanged forwarding.
        /// </summary>
        protected virtual void OnValueChanged(T oldValue, T newValue)
        {
            base.OnValueChanged(new PropertyChangedEventArgs(Name));

            var e = new ValueChangedEventArgs<T>(oldValue, newValue);
            _ValueChanged.Invoke(this, e);
        }
    }
}
