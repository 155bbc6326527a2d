/*
 * Adapts equality and hash delegates to both the generic and non-generic equality comparer
 * interfaces. The non-generic members cast their arguments to T and forward to the same delegates.
 * An argument that is not a T throws InvalidCastException.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
	public sealed class DelegateEqualityComparer<T> : IEqualityComparer<T>, IEqualityComparer
	{
		readonly Func<T, T, bool> _equalsFunc;
		readonly Func<T, int> _getHashCodeFunc;

		public
		DelegateEqualityComparer(Func<T, T, bool> equalityFunc, Func<T, int> hashCodeFunc)
		{
			Contract.Requires(equalityFunc != null);
			Contract.Requires(hashCodeFunc != null);

			_equalsFunc = equalityFunc;
			_getHashCodeFunc = hashCodeFunc;
		}

		public
		DelegateEqualityComparer(Func<T, T, bool> equalityFunc)
			: this(equalityFunc, DelegateEqualityComparer<T>.DefaultGetHashCodeFunc)
		{
		}

		public bool
		Equals(T x, T y)
		{
			var result = _equalsFunc(x, y);

			return result;
		}

		public int
		GetHashCode(T obj)
		{
			var result = _getHashCodeFunc(obj);

			return result;
		}

		bool
		IEqualityComparer.Equals(object x, object y)
		{
			var xCast = (T)x;
			var yCast = (T)y;
			var result = _equalsFunc(xCast, yCast);

			return result;
		}

		int
		IEqualityComparer.GetHashCode(object obj)
		{
			Contract.Requires(obj != null);

			var objCast = (T)obj;
			var result = _getHashCodeFunc(objCast);

			return result;
		}

		/// <summary>
		/// Returns 0 for every value. This stays consistent with any equality delegate, but it puts
		/// all items in a hashed collection under one hash code.
		/// </summary>
		static readonly Func<T, int> DefaultGetHashCodeFunc = (T obj) => 0;
	}
}
