/*
 * Derives a collection property from a source collection property without converting its items,
 * using an identity transform.
 */
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Core
{
	public class BoundCollectionProperty<T> : TransformedCollectionProperty<T, T>
	{
		protected internal
		BoundCollectionProperty(string name, ObservableObject owner, ObservableCollectionPropertyBase<T> source)
			: base(name, owner, source, Identity)
		{
		}

		static T
		Identity(T value)
		{
			return value;
		}
	}
}
