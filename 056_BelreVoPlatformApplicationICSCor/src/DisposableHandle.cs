/*
 * Runs a supplied cleanup action once, either on an explicit Dispose or from the finalizer. A
 * plain Action runs from the finalizer only if runFromFinalizer is true. An Action<bool> receives
 * the disposing flag and decides for itself.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
	public sealed class DisposableHandle : IDisposable
	{
		public
		DisposableHandle(Action dispose)
			: this(dispose, false)
		{
		}

		public
		DisposableHandle(Action dispose, bool runFromFinalizer)
		{
			Contract.Requires(dispose != null);

			_Dispose = (d) =>
			{
				if (d || runFromFinalizer)
				{
					dispose();
				}
			};
		}

		public
		DisposableHandle(Action<bool> dispose)
		{
			if (dispose == null)
			{
				throw new ArgumentNullException("dispose");
			}

			_Dispose = dispose;
		}

		~DisposableHandle()
		{
			Dispose(false);
		}

		public void
		Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		void
		Dispose(bool disposing)
		{
			if (!_IsDisposed)
			{
				// The flag is set after the call. If the action throws, the handle remains
				// undisposed.
				_Dispose.Invoke(disposing);
			}

			_IsDisposed = true;
		}

		readonly Action<bool> _Dispose;
		bool _IsDisposed;
	}
}
