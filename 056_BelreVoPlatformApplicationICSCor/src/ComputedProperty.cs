/*
 * Holds a value that is produced by a compute delegate and refreshed whenever a property it
 * depends on changes. The value starts as default(T) and changes only when Recompute runs, which
 * stores the new result through SetValue. Dependencies are attached by property name on any
 * observable object. Plain properties are watched through ValueChanged and collection properties
 * through CollectionChanged. Both are wrapped as weak handlers tied to Owner.
 */
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
	public class ComputedProperty<T> : ObservablePropertyBase<T>
	{
		protected internal
		ComputedProperty(string name, ObservableObject owner, Func<T> compute, Func<T, T, bool> equalityComparer)
			: base(name, owner, default(T), equalityComparer)
		{
			Contract.Requires(compute != null);

			_Compute = compute;
		}

		public T
		Value
		{
			get
			{
				var result = GetValue();

				return result;
			}
		}

		public void
		Recompute()
		{
			Recompute(_Compute);
		}

		/// <summary>
		/// Derived classes can override this to change how the delegate's result is obtained or
		/// stored.
		/// </summary>
		protected virtual void
		Recompute(Func<T> compute)
		{
			var newVal = compute();

			SetValue(newVal);
		}

		public void
		AddDependency(ObservableObject obj, string propertyName)
		{
			Contract.Requires(obj != null);
			Contract.Requires(propertyName != null);

			var prop = obj.GetProperty(propertyName);
			var handler = WeakEventHandler.Wrap(Owner, (EventHandler<PropertyChangedEventArgs>)this.OnDependencyChanged);

			prop.ValueChanged += handler;
		}

		public void
		RemoveDependency(ObservableObject obj, string propertyName)
		{
			Contract.Requires(obj != null);
			Contract.Requires(propertyName != null);

			var prop = obj.GetProperty(propertyName);
			var handler = WeakEventHandler.Wrap(Owner, (EventHandler<PropertyChangedEventArgs>)this.OnDependencyChanged);

			prop.ValueChanged -= handler;
		}

		public void
		AddCollectionDependency(ObservableObject obj, string propertyName)
		{
			Contract.Requires(obj != null);
			Contract.Requires(propertyName != null);

			var prop = obj.GetProperty(propertyName);
			var collProp = prop as IObservableCollectionProperty;

			if (collProp == null)
			{
				// Only properties that implement IObservableCollectionProperty expose
				// CollectionChanged, so any other property is rejected here instead of being
				// silently ignored.
				throw new InvalidOperationException("Property '" + prop.Name + "' is not a collection property");
			}

			var handler = new NotifyCollectionChangedEventHandler(this.OnDependencyChanged);

			collProp.CollectionChanged += WeakEventHandler.Wrap(Owner, handler);
		}

		public void
		RemoveCollectionDependency(ObservableObject obj, string propertyName)
		{
			Contract.Requires(obj != null);
			Contract.Requires(propertyName != null);

			var prop = obj.GetProperty(propertyName);
			var collProp = prop as IObservableCollectionProperty;

			if (collProp == null)
			{
				throw new InvalidOperationException("Property '" + prop.Name + "' is not a collection property");
			}

			var handler = new NotifyCollectionChangedEventHandler(this.OnDependencyChanged);

			collProp.CollectionChanged -= WeakEventHandler.Wrap(Owner, handler);
		}

		/// <summary>
		/// The parameter is typed as EventArgs so that the same method fits both the
		/// property-changed and collection-changed handler types. Any change, whatever its
		/// arguments, triggers a full recompute.
		/// </summary>
		void
		OnDependencyChanged(object sender, EventArgs e)
		{
			Recompute();
		}

		readonly Func<T> _Compute;
	}
}
