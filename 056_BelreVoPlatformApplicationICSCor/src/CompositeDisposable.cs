/*
 * Groups several disposables so they can be disposed together, one after another in the order they
 * were passed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
	public sealed class CompositeDisposable : IDisposable
	{
		readonly IEnumerable<IDisposable> _members;
		bool _isDisposed;

		public
		CompositeDisposable(params IDisposable[] members)
		{
			Contract.Requires(members != null);
			Contract.Requires(Contract.ForAll(members, m => m != null));

			// The members are copied to an array, so later changes to the caller's collection do
			// not change what is disposed.
			_members = members.ToArray();
		}

		public
		CompositeDisposable(IEnumerable<IDisposable> members)
		{
			Contract.Requires(members != null);
			Contract.Requires(Contract.ForAll(members, m => m != null));

			_members = members.ToArray();
		}

		public void
		Dispose()
		{
			// Setting the flag before disposing means a second call does nothing, even if a
			// member's Dispose throws.
			if (!_isDisposed)
			{
				_isDisposed = true;

				foreach (var m in _members)
				{
					m.Dispose();
				}
			}
		}
	}
}
