/*
 * Extension helpers that turn change notifications into callbacks. They report which index a
 * collection mutation touched, run an action when a named property changes on an object or on any
 * item of an observable collection, forward one object's change under another property name, and
 * dispatch collection-change arguments to add, remove and reset callbacks. The four property
 * bindings all go through BindCore, which reads the property by reflection and returns a handle
 * whose disposal unsubscribes. Item-level listening is done by CollectionPropertyListener, which
 * follows the collection's own change events to keep its item subscriptions in step with the
 * contents.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Core
{
	public static class ObservableExtensions
	{
        /// <summary>
        /// Returns the earliest index affected while this collection is mutated by an Action
        /// Note that this is -1 if the collection is not mutated OR if the CollectionChanged event handler that is invoked for add or delete operations is OutOfRange or lower than 0 
        /// https://msdn.microsoft.com/en-us/library/system.collections.specialized.notifycollectionchangedevent(v=vs.110).aspx
        /// for all 5 cases, NewStartingIndex and OldStartingIndex payloads are:
        /// 1 Add: NewStartingIndex
        /// 2 Remove: OldStartingIndex
        /// 3 Replace: Index of replaced entry
        /// 4 Move: NewStartingIndex for destination and OldStartingIndex for source
        /// 5 Reset: This case is handled as EarliestIndexAffected = 0
        /// </summary>
        /// <provides>The earliest index affected in this collection</provides>
        public static int GetFirstAffectedIndferOnCollectionChanged<TCollection>(this TCollection collection, Action<TCollection> action) where TCollection : INotifyCollectionChanged
        {
            Contract.Requires(collection != null);
            Contract.Requires(action != null);

            // Starts at -1 so the first non-negative index is taken as it is, and after that each
            // index can only lower it. Example: if the action adds at 5 and then removes at 2, the
            // value goes from -1 to 5 to 2.
            var earliestIndexAffected = -1;

            NotifyCollectionChangedEventHandler handler = (sender, args) =>
            {
                // Both starting indices are checked because Remove, Replace and Move carry an old
                // index. A negative value means the event gave none, and it is ignored.
                int oldIndex = args.OldStartingIndex;
                if (oldIndex >= 0)
                {
                    earliestIndexAffected = earliestIndexAffected < 0 ? oldIndex : Math.Min(earliestIndexAffected, oldIndex);
                }

                int newIndex = args.NewStartingIndex;
                if (newIndex >= 0)
                {
                    earliestIndexAffected = earliestIndexAffected < 0 ? newIndex : Math.Min(earliestIndexAffected, newIndex);
                }

                // Reset is checked last so it overrides any index seen in the same event. Later
                // events in the action cannot raise it above 0, because Math.Min keeps it there.
                if (args.Action == NotifyCollectionChangedAction.Reset)
                {
						earliestIndexAffected = 0;
					}
			};

            // The handler is attached only while the action runs, so changes raised by other code
            // before or after it are not counted.
            collection.CollectionChanged += handler;

            action(collection);
		
		    collection.CollectionChanged -= handler;

            return earliestIndexAffected;
        }

        public static IDisposable RegisterComputedItemProperty<TCollection, TResult>(this ObservableProperty<TResult> resultProperty, TCollection collection, string itemPropertyName, Func<TCollection, TResult> computeCollectionResultFunc) where TCollection : INotifyCollectionChanged, IEnumerable
        {
			Contract.Requires(resultProperty != null);
			Contract.Requires(computeCollectionResultFunc != null);

            // Recomputes the whole result from the collection instead of adjusting it per item, so
            // the function sees every current item each time.
            Action<TCollection> updateResultProperty = (c) =>
            {
                var newValue = computeCollectionResultFunc(c);
                resultProperty.Value = newValue;
            };

            // Only a change of itemPropertyName on an item triggers recomputation. Adding or
            // removing items changes which items are listened to but does not itself call the
            // function. The returned handle ends the listening.
            return collection.RegisterItemPropertyChangedHandler(itemPropertyName, (sender, args) => updateResultProperty(collection));
        }

        /// <summary>
        /// The listener subscribes as soon as it is constructed, and disposing the returned object
        /// is the only path that detaches it.
        /// </summary>
        public static IDisposable RegisterItemPropertyChangedHandler<TCollection>(this TCollection collection, string propertyName, PropertyChangedEventHandler handler) where TCollection : INotifyCollectionChanged, IEnumerable
        {            
			Contract.Requires(collection != null);
			Contract.Requires(propertyName != null);
			Contract.Requires(handler != null);

			return new CollectionPropertyListener(collection, propertyName, handler);
        }

        public static IDisposable Bind<TObject, TProperty>(this TObject obj, 
            System.Linq.Expressions.Expression<Func<TObject, TProperty>> source, Action<TProperty> target, bool initialize = true) where TObject : INotifyPropertyChanged
        {
            Contract.Requires(obj != null);
            Contract.Requires(source != null);
            Contract.Requires(target != null);
            Contract.Requires(ExpressionAnalysis.IsSimplePropertyAccessor(source));

            // The precondition requires the lambda body to be a member access to a property, so
            // the casts take the PropertyInfo straight from it; for x => x.Name that is the Name
            // property.
            var prop = (System.Reflection.PropertyInfo)(((System.Linq.Expressions.MemberExpression)source.Body).Member);
            return BindCore<TProperty>(obj, null, prop, target, initialize, false);
        }

        /// <summary>
        /// Same as Bind, but the handler removes itself after the first matching change. The
        /// initial call made when initialize is true does not count as that change.
        /// </summary>
        public static IDisposable BindOnce<TObject, TProperty>(this TObject obj, 
            System.Linq.Expressions.Expression<Func<TObject, TProperty>> source, Action<TProperty> target, bool initialize = true) where TObject : INotifyPropertyChanged
        {
            Contract.Requires(obj != null);
            Contract.Requires(source != null);
            Contract.Requires(target != null);
            Contract.Requires(ExpressionAnalysis.IsSimplePropertyAccessor(source));

            var prop = (System.Reflection.PropertyInfo)(((System.Linq.Expressions.MemberExpression)source.Body).Member);
            return BindCore<TProperty>(obj, null, prop, target, initialize, true);
        }

        /// <summary>
        /// Like Bind, but passes owner so the handler is wrapped by WeakEventHandler.Wrap before it
        /// is attached.
        /// </summary>
        public static IDisposable WeakBind<TObject, TProperty>(this TObject obj, ObservableBase owner,
            System.Linq.Expressions.Expression<Func<TObject, TProperty>> source, Action<TProperty> target, bool initialize = true) where TObject : INotifyPropertyChanged
        {
            Contract.Requires(obj != null);
            Contract.Requires(owner != null);
            Contract.Requires(source != null);
            Contract.Requires(target != null);
            Contract.Requires(ExpressionAnalysis.IsSimplePropertyAccessor(source));

            var prop = (System.Reflection.PropertyInfo)(((System.Linq.Expressions.MemberExpression)source.Body).Member);
            return BindCore<TProperty>(obj, owner, prop, target, initialize, false);
        }

        public static IDisposable WeakBindOnce<TObject, TProperty>(this TObject obj, ObservableBase owner,
            System.Linq.Expressions.Expression<Func<TObject, TProperty>> source, Action<TProperty> target, bool initialize = true) where TObject : INotifyPropertyChanged
        {
            Contract.Requires(obj != null);
            Contract.Requires(owner != null);
            Contract.Requires(source != null);
            Contract.Requires(target != null);
            Contract.Requires(ExpressionAnalysis.IsSimplePropertyAccessor(source));

            var prop = (System.Reflection.PropertyInfo)(((System.Linq.Expressions.MemberExpression)source.Body).Member);
            return BindCore<TProperty>(obj, owner, prop, target, initialize, true);
        }

        /// <summary>
        /// Shared by all four property bindings. A null weakOwner gives a plain subscription, and
        /// isOneTimeUse makes the handler detach after its first run. The returned DisposableHandle
        /// runs disposalAction.
        /// </summary>
        static IDisposable BindCore<TProperty>(INotifyPropertyChanged obj, ObservableBase weakOwner,
            System.Reflection.PropertyInfo prop, Action<TProperty> action, bool initialize, bool isOneTimeUse)
        {
            Contract.Requires(obj != null);
            Contract.Requires(prop != null);
            Contract.Requires(typeof(TProperty).IsAssignableFrom(prop.PropertyType));

            // Declared before the handler so the handler's closure can call it; it is assigned
            // right after.
            Action disposalAction = null;
            PropertyChangedEventHandler handler = (s, e) =>
            {
                // Names match case-insensitively, so a notification for "name" also fires a
                // binding on Name, while a null or different name is ignored. The value is reread
                // from the object rather than taken from the event.
                if (string.Equals(e.PropertyName, prop.Name, StringComparison.InvariantCultureIgnoreCase))
                {
                    var value = (TProperty)prop.GetValue(obj, null);
                    action(value);

                    if (isOneTimeUse)
                    {
                        disposalAction();
                    }
                }
            };

            // The lambda captures the handler variable, not its current value. After the
            // reassignment below, disposal therefore removes the wrapped delegate that is actually
            // subscribed.
            disposalAction = () =>
            {
                obj.PropertyChanged -= handler;
            };

            if (weakOwner != null)
            {
                handler = WeakEventHandler.Wrap(weakOwner, handler);
            }

            if (initialize) //Need to initialize, otherwise when we bind, object might already have this property set
            {
                var value = (TProperty)prop.GetValue(obj, null);
                action(value);
            }

            obj.PropertyChanged += handler;
            return new DisposableHandle(disposalAction);
        }

        /// <summary>
        /// Hands the source and the per-element transform to BoundCollection.Create and returns its
        /// result.
        /// </summary>
        public static BoundCollection<TTargetElement> Bind<TSourceCollection, TSourceElement, TTargetElement>(this TSourceCollection source, Func<TSourceElement, TTargetElement> transform)
            where TSourceCollection : IEnumerable<TSourceElement>, INotifyCollectionChanged
        {
            Contract.Requires(source != null);
            Contract.Requires(transform != null);

            return BoundCollection.Create(source, transform);
        }
		/// <summary>
		/// Keeps a PropertyChanged subscription on every item of the collection that implements
		/// INotifyPropertyChanged and passes on only notifications for one property name. Items of
		/// other types are skipped by OfType.
		/// </summary>
		class CollectionPropertyListener : IDisposable
		{
			private readonly INotifyCollectionChanged _Collection;
			private readonly string _PropertyName;
			private readonly PropertyChangedEventHandler _Handler;
			private bool _IsDisposed;
			/// <summary>
			/// A single multicast delegate holding one unsubscribe action per item from the last
			/// snapshot. It is null when that snapshot had no observable items, which is why it is
			/// null-checked before each call.
			/// </summary>
			private Action _RemoveAll;

			public CollectionPropertyListener(INotifyCollectionChanged collection, string propertyName, PropertyChangedEventHandler handler)
			{
				_Collection = collection;
				_PropertyName = propertyName;
				_Handler = handler;

				_Collection.CollectionChanged += OnCollectionChanged;

				var initialItems = ((IEnumerable)_Collection).OfType<INotifyPropertyChanged>();
				initialItems.ForEach(i => i.PropertyChanged += OnItemPropertyChanged);

				_RemoveAll = initialItems.Select(m => new Action(() => m.PropertyChanged -= OnItemPropertyChanged)).Aggregate((Action)null, (a, b) => a + b);
			}

			/// <summary>
			/// The finalizer passes false, which only marks the listener disposed; event handlers
			/// are detached only through an explicit Dispose.
			/// </summary>
			~CollectionPropertyListener()
			{
				Dispose(false);
			}

			public void Dispose()
			{
				Dispose(true);
				GC.SuppressFinalize(this);
			}

			protected virtual void Dispose(bool disposing)
			{
				// The _IsDisposed check makes repeated Dispose calls detach only once.
				if (!_IsDisposed && disposing)
				{
					_Collection.CollectionChanged -= OnCollectionChanged;
					if (_RemoveAll != null)
						_RemoveAll();
				}

				_IsDisposed = true;
			}

			private void OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
			{
				// Added and removed items are subscribed or unsubscribed one by one, and a Replace
				// does both. On Reset the previous snapshot is unsubscribed and every current item
				// is subscribed again, since a Reset carries no item lists.
				e.Handle<INotifyPropertyChanged>
				(
					added => added.PropertyChanged += OnItemPropertyChanged,
					removed => removed.PropertyChanged -= OnItemPropertyChanged,
					() =>
					{
						if (_RemoveAll != null)
							_RemoveAll();

						((IEnumerable)_Collection).OfType<INotifyPropertyChanged>()
							.ForEach(i => i.PropertyChanged += OnItemPropertyChanged);
					}
				);

				// After any change the unsubscribe list is rebuilt from the current contents, so a
				// later Reset or Dispose reaches exactly the items now in the collection.
				var initialItems = ((IEnumerable)_Collection).OfType<INotifyPropertyChanged>();
				_RemoveAll = initialItems.Select(m => new Action(() => m.PropertyChanged -= OnItemPropertyChanged))
					.Aggregate((Action)null, (a, b) => a + b);
			}

			private void OnItemPropertyChanged(object sender, PropertyChangedEventArgs e)
			{
				// Unlike BindCore, this comparison is case-sensitive.
				if (e.PropertyName == _PropertyName)
					_Handler(sender, e);
			}
		}

        /// <summary>
        /// Turns a change of sourceProp on sourceObject into a call of onPropertyChanged with the
        /// target property's name. Example: with sourceProp x =&gt; x.Count and targetProp t =&gt;
        /// t.Total, a Count change calls onPropertyChanged("Total"). initialize is false, so
        /// nothing is raised at registration.
        /// </summary>
        public static IDisposable ForwardProperty<TSource, TTarget, TSourceProperty, TTargetProperty>(this TSource sourceObject, TTarget targetObject, 
            System.Linq.Expressions.Expression<Func<TSource, TSourceProperty>> sourceProp, 
            System.Linq.Expressions.Expression<Func<TTarget, TTargetProperty>> targetProp, Action<string> onPropertyChanged) 
            where TSource : INotifyPropertyChanged
        {
            Contract.Requires(sourceObject != null);
            Contract.Requires(targetObject != null);
            Contract.Requires(sourceProp != null);
            Contract.Requires(targetProp != null);
            Contract.Requires(onPropertyChanged != null);
            Contract.Requires(ExpressionAnalysis.IsSimplePropertyAccessor(sourceProp));
            Contract.Requires(ExpressionAnalysis.IsSimplePropertyAccessor(targetProp));

            var prop = (System.Reflection.PropertyInfo)(((System.Linq.Expressions.MemberExpression)targetProp.Body).Member);
            return sourceObject.Bind(sourceProp, (TSourceProperty _) => onPropertyChanged(prop.Name), false);
        }

        /// <summary>
        /// Forwarding to a property of the target named by a parameterless accessor
        /// (<c>() => Property</c>), as the application's option view models write it.
        /// </summary>
        public static IDisposable ForwardProperty<TSource, TSourceProperty, TTargetProperty>(this TSource sourceObject, object targetObject,
            System.Linq.Expressions.Expression<Func<TSource, TSourceProperty>> sourceProp,
            System.Linq.Expressions.Expression<Func<TTargetProperty>> targetProp, Action<string> onPropertyChanged)
            where TSource : INotifyPropertyChanged
        {
            Contract.Requires(sourceObject != null);
            Contract.Requires(targetProp != null);
            Contract.Requires(onPropertyChanged != null);

            // Only the name of the property in the parameterless lambda is used.
            var prop = (System.Reflection.PropertyInfo)(((System.Linq.Expressions.MemberExpression)targetProp.Body).Member);
            return sourceObject.Bind(sourceProp, (TSourceProperty _) => onPropertyChanged(prop.Name), false);
        }

        /// <summary>
        /// Same forwarding, but through WeakBind with targetObject as the weak owner.
        /// </summary>
        public static IDisposable WeakForwardProperty<TSource, TTarget, TSourceProperty, TTargetProperty>(this TSource sourceObject, ObservableBase targetObject,
            System.Linq.Expressions.Expression<Func<TSource, TSourceProperty>> sourceProp,
            System.Linq.Expressions.Expression<Func<TTarget, TTargetProperty>> targetProp, Action<string> onPropertyChanged)
            where TSource : INotifyPropertyChanged
        {
            Contract.Requires(sourceObject != null);
            Contract.Requires(targetObject != null);
            Contract.Requires(sourceProp != null);
            Contract.Requires(targetProp != null);
            Contract.Requires(onPropertyChanged != null);
            Contract.Requires(ExpressionAnalysis.IsSimplePropertyAccessor(sourceProp));
            Contract.Requires(ExpressionAnalysis.IsSimplePropertyAccessor(targetProp));

            var prop = (System.Reflection.PropertyInfo)(((System.Linq.Expressions.MemberExpression)targetProp.Body).Member);
            return sourceObject.WeakBind(targetObject, sourceProp, (TSourceProperty _) => onPropertyChanged(prop.Name), false);
        }

        /// <summary>
        /// Dispatches a collection change to typed callbacks, and any callback may be null to
        /// ignore that kind. Items are cast to T one at a time as they are passed on.
        /// </summary>
        public static void Handle<T>(this NotifyCollectionChangedEventArgs e, Action<T> onAdd, Action<T> onRemove, Action onReset)
        {
            Contract.Requires(e != null);

            // Move passes this check but matches none of the branches below, so it calls no
            // callback.
            if (e.Action != NotifyCollectionChangedAction.Add
              && e.Action != NotifyCollectionChangedAction.Remove
              && e.Action != NotifyCollectionChangedAction.Replace
              && e.Action != NotifyCollectionChangedAction.Move
              && e.Action != NotifyCollectionChangedAction.Reset)
                throw new ArgumentException("Unexpected collection action", "e");

            // For Replace, the old items go to onRemove before the new ones go to onAdd. A
            // listener can therefore detach from the outgoing item before attaching to its
            // replacement.
            if (e.Action == NotifyCollectionChangedAction.Remove || e.Action == NotifyCollectionChangedAction.Replace)
                if (onRemove != null)
                    ((IEnumerable)e.OldItems).Cast<T>().ForEach(onRemove);

            if (e.Action == NotifyCollectionChangedAction.Add || e.Action == NotifyCollectionChangedAction.Replace)
                if (onAdd != null)
                    ((IEnumerable)e.NewItems).Cast<T>().ForEach(onAdd);

            if (e.Action == NotifyCollectionChangedAction.Reset && onReset != null)
                onReset();
        }
	}
}
