/*
 * Derives a property from a source property with an unchanged value, using an identity transform
 * and the caller's equality comparer.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Core
{
	public class BoundProperty<T> : TransformedProperty<T, T>
	{
		protected internal
		BoundProperty(string name, ObservableObject owner, Func<T, T, bool> equalityComparer, ObservablePropertyBase<T> source)
			: base(name, owner, equalityComparer, source, Identity)
		{
		}

		static T
		Identity(T value)
		{
			return value;
		}
	}
}
