using BelreVo.Platform.Application.ICS.Core;
using System;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Threading;
using System.Windows.Threading;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// An observable lazy object. This class does not use the language (.NET Framework 4) Lazy class
    /// Returns a default value while it asynchronously obtains the real value from a function.
    /// Cannot return a value synchronously and notify via various events.
    /// </summary>
    /// <typeparam name="T">Class type for the object to use lazily</typeparam>
    public class ObservableAsynchronousLazy<T> : INotifyPropertyChanged
    {
        /// <summary>
        /// Name of the initialization stage property passed to the <see cref="INotifyPropertyChanged"/> handler
        /// </summary>
        private const string InitStagePropName = "InitializationStage";

        /// <summary>
        /// Name of the value property passed to the <see cref="INotifyPropertyChanged"/> handler
        /// </summary>
        private const string ValuePropName = "Value";

        /// <summary>
        /// Contains the user-specified default values
        /// </summary>
        private readonly T _defaultValue;

        /// <summary>
        /// User-specified function to return the proper value. This is done asynchronously
        /// </summary>
        private readonly Func<T> _initializer;


        /// <summary>
        /// Dispatcher reference used for marshalling event back to the UI thread
        /// </summary>
        private Dispatcher _dispatcher;

        /// <summary>
        /// The initialization stage of the class instance, tells what has value has been initialized
        /// before and raises OnPropertyChanged events on state change
        /// </summary>
        private InitStage _initializeStage = InitStage.NonInitialized;

        /// <summary>
        /// The user-specified value after an call to Value property
        /// It will switch to this value after the asynchronous call has completed 
        /// </summary>
        private T _value;

        /// <summary>
        /// Represent the various initialized states of the <see cref="ObservableAsynchronousLazy&lt;T&gt;"/>
        /// </summary>
        public enum InitStage
        {
            /// <summary>
            /// No value requested, function has not been called
            /// </summary>
            NonInitialized,

            /// <summary>
            /// Value requested, function has been called. Initializing the actual value
            /// Default values are returned
            /// </summary>
            Initializing,

            /// <summary>
            /// Initialization complete, function returned, Actual values are returned
            /// </summary>
            Initialized
        }

        /// <summary>
        /// Gets the current <see cref="InitStage"/> of the object
        /// </summary>
        public InitStage InitializationStage
        {
            get { return _initializeStage; }
        }

        /// <summary>
        /// Gets the lazy value.
        /// </summary>
        /// <value>
        /// Retrieve the object of T. Subsequent calls will return various values based on initialization stage.
        /// 1) NonInitialized - Return the default value while triggering a load
        /// 2) Initializing - Return the defaut value still
        /// 3) Initialized - Return the actual value of the object
        /// </value>
        public T Value
        {
            get
            {
                switch (_initializeStage)
                {
                    case InitStage.NonInitialized:
                        // The dispatcher is captured on the thread that first reads Value, and the
                        // result is marshalled back to that thread; the first read should
                        // therefore happen on the UI thread.
                        _dispatcher = Dispatcher.CurrentDispatcher;
                        // The stage is set before the work is queued, so further reads return the
                        // default and never start a second load.
                        _initializeStage = InitStage.Initializing;
                        RaisePropertyChangedEvent(InitStagePropName);

                        ThreadPool.QueueUserWorkItem(_ =>
                        {
                            // This runs on a thread-pool thread, so the initializer must not touch
                            // UI objects; an exception here is unhandled on that thread and the
                            // stage stays Initializing.
                            var initedValue = _initializer.Invoke();
                            _dispatcher.BeginInvoke((Action)(() =>
                            {
                                // The value and stage change only on the dispatcher thread, so
                                // readers on that thread never see Initialized without the value
                                // being set.
                                _value = initedValue;
                                _initializeStage = InitStage.Initialized;
                                // Value is raised before InitializationStage, so a listener
                                // reacting to the stage change already finds the final value.
                                RaisePropertyChangedEvent(ValuePropName);
                                RaisePropertyChangedEvent(InitStagePropName);
                            }));
                        });

                        return _defaultValue;

                    case InitStage.Initializing:
                        return _defaultValue;

                    case InitStage.Initialized:
                        return _value;

                    default:
                        throw new InvalidOperationException("Invalid initialization stage");
                }
            }
        }

        /// <summary>
        /// An Event wrapper around the <see cref="PropertyChanged"/> event
        /// </summary>
        private readonly WeakAwareEvent<PropertyChangedEventHandler, PropertyChangedEventArgs> _propertyChanged = new WeakAwareEvent<PropertyChangedEventHandler, PropertyChangedEventArgs>((p, s, e) => p(s, e));

        /// <summary>
        /// Initializes a new instance of the <see cref="ObservableAsynchronousLazy&lt;T&gt;" /> class.
        /// </summary>
        /// <param name="defaultValue">Default Value</param>
        /// <param name="initalizationFunction">Function to obtain the actual value while returning the default</param>
        public ObservableAsynchronousLazy(T defaultValue, Func<T> initalizationFunction)
        {
            // Only the initializer is required; the default value may be null and is returned
            // until loading finishes.
            if (initalizationFunction == null)
            {
                throw new ArgumentNullException("initalizationFunction");
            }

            _defaultValue = defaultValue;
            // _value starts as the default, so it never holds an uninitialized value even before
            // loading completes.
            _value = _defaultValue;
            _initializer = initalizationFunction;
        }

        /// <summary>
        /// Raises the <see cref="ObservableAsynchronousLazy&lt;T&gt;.PropertyChanged"/> event
        /// </summary>
        /// <param name="propName">Name of the property to pass to the handler</param>
        private void RaisePropertyChangedEvent(string propName)
        {
            // The field is readonly and set when the object is built, so this check never fails;
            // events are raised through the weak-aware wrapper.
            var @ref = _propertyChanged;
            if (@ref != null)
                @ref.Invoke(this, new PropertyChangedEventArgs(propName));
        }

        #region INotifyPropertyChanged Members

        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            // Handlers are stored in the weak-aware event rather than a plain delegate field, so
            // subscribing by itself may not keep the subscriber alive.
            add { _propertyChanged.Add(value); }
            remove { _propertyChanged.Remove(value); }
        }

        #endregion
    }
}
