/*
 * Base for objects that report property changes. Subscribers are held in a WeakAwareEvent rather
 * than a plain delegate field. Every change flows through the virtual
 * OnPropertyChanged(PropertyChangedEventArgs), which logs at debug level and invokes the handlers
 * with this object as sender. SetProperty assigns a backing field and raises the event only when
 * the value differs. The property name comes from the caller, an accessor expression or an
 * explicit argument.
 */
namespace BelreVo.Platform.Application.ICS.Core {
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics.Contracts;
    using System.Runtime.CompilerServices;
    using System.Security.Permissions;
    using System.Threading;

    using log4net;


    // This type is thread-safe.
    //
    // Cross-thread event raising is supported.
    public class ObservableBase: INotifyPropertyChanged {
        
        private static readonly ILog Log = LogManager.GetLogger(typeof(ObservableBase));

        /// <summary>
        /// The lambda tells the event how to call one stored handler with a sender and arguments.
        /// </summary>
        private readonly WeakAwareEvent<PropertyChangedEventHandler, PropertyChangedEventArgs> _propertyChanged = 
            new WeakAwareEvent<PropertyChangedEventHandler, PropertyChangedEventArgs>((p, s, e) => p(s, e));

        private WeakEventHandlerCollection _weakEventHandlers;


        internal WeakEventHandlerCollection WeakEventHandlers {
            get {
                if (_weakEventHandlers == null) {
                    // If two threads race, CompareExchange stores only the first instance, and
                    // both then return the field, so callers share one collection.
                    Interlocked.CompareExchange(ref _weakEventHandlers, new WeakEventHandlerCollection(), null);
                }
                return _weakEventHandlers;
            }
        }


        public event PropertyChangedEventHandler PropertyChanged {
            add {
                _propertyChanged.Add(value);
            }
            remove {
                _propertyChanged.Remove(value);
            }
        }

        protected void SetProperty<T>(ref T field, T value, [CallerMemberName]string propertyName = "") {
            Contract.Requires(propertyName != null);
            Contract.Requires(propertyName != String.Empty, "Property name may not be empty; are caller info attributes supported?");

            // Uses the type's default equality, so for a reference type that does not override
            // Equals, a new object with the same contents still counts as a change.
            if (!EqualityComparer<T>.Default.Equals(field, value)) {
                field = value;

                OnPropertyChanged(propertyName);
            }
        }

        /// <summary>
        /// The same, with the property named by an accessor (<c>() => Property</c>).
        /// </summary>
        protected void SetProperty<T>(ref T field, T value, System.Linq.Expressions.Expression<Func<T>> property) {
            // The body must be a plain member access such as () => Name; any other expression
            // fails the cast with InvalidCastException.
            SetProperty(ref field, value, ((System.Linq.Expressions.MemberExpression)property.Body).Member.Name);
        }

        protected void OnPropertyChanged([CallerMemberName]string propertyName = "") {
            Contract.Requires(propertyName != null);
            Contract.Requires(propertyName != String.Empty, "Property name may not be empty; are caller info attributes supported?");

            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e) {
            if (e == null) {
                throw new ArgumentNullException("e");
            }
            if (Log.IsDebugEnabled) {
                // The check avoids formatting when debug logging is off; the doubled braces print
                // literal braces around this object's ToString.
                Log.DebugFormat("{{{0}}}: PropertyChanged: {1}; Notifying {2} listeners", this, e.PropertyName, _propertyChanged.Count);
            }
            _propertyChanged.Invoke(this, e);
        }
    }
}
