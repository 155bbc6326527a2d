/*
 * Defines the subscription, request and response objects that carry an FQL query from a client to
 * a requester and back. An FqlSubscription registers itself with its requester on construction and
 * asks it for a new request on each Refresh. It turns each delivered response into an Update
 * event. Disposing it cancels its token, which moves any pending FqlRequest created with that
 * token to Canceled.
 */
using System;
using System.Threading;

namespace RtdServer.Fql
{
	public class FqlUpdateEventArgs : EventArgs
	{
		public FqlUpdateEventArgs(IFqlResponse response)
		{
			Response = response;
		}

		public IFqlResponse Response { get; private set; }
	}

	public abstract class FqlResponse : IFqlResponse
	{
		protected FqlResponse(object result)
		{
			Result = result;
		}
		
		public object Result { get; private set; }

		public abstract bool IsNa { get; }
	}

	public class FqlRequest : IFqlRequest
	{
		/// <summary>
		/// A request moves from Pending to exactly one of Done or Canceled, whichever happens
		/// first, and never leaves that state.
		/// </summary>
		enum State
		{
			Pending,
			Done,
			Canceled,
		}

		CancellationTokenRegistration _cancelCallback;
		readonly Action<IFqlResponse> _resultCallback;
		State _state;
		readonly object _lock = new object();
		
		public FqlRequest(CancellationToken cancelToken, Action<IFqlResponse> resultCallback)
		{
			_state = State.Pending;
			// If the token is already canceled, Register runs Cancel at once, so the request
			// starts out Canceled and its callback never fires.
			_cancelCallback = cancelToken.Register(Cancel);
			_resultCallback = resultCallback;
		}

		public void Dispose()
		{
			_cancelCallback.Dispose();
		}

		public bool Done { 
			get { lock (_lock) { return _state == State.Done; } }
		}

		public bool Canceled {
			get { lock (_lock) { return _state == State.Canceled; } }
		}

		/// <summary>
		/// The callback runs inside the lock, so it fires at most once and cannot interleave with
		/// Cancel.
		/// </summary>
		public void SetResult(IFqlResponse result)
		{
			lock (_lock)
			{
				if (_state == State.Pending)
				{
					_state = State.Done;
					_resultCallback(result);
				}
			}
		}

		void Cancel()
		{
			lock (_lock)
			{
				if (_state == State.Pending)
					_state = State.Canceled;
			}
		}
	}

	public class FqlSubscription : IFqlSubscription
	{
		readonly IFqlRequester _fqlHelper;
		readonly CancellationTokenSource _cts = new CancellationTokenSource();

		public FqlSubscription(string ticker, string query, IFqlRequester fqlHelper)
		{
			Ticker = ticker;
			Query = query;
			_fqlHelper = fqlHelper;
			// Registering here ties the subscription's lifetime to the token: cancelling it in
			// Dispose removes the subscription from the requester's refresh list.
			_fqlHelper.AddToRefreshList(this);
		}
		
		public void Dispose()
		{
			_cts.Cancel();
		}

		public string Ticker { get; private set; }

		public string Query { get; private set; }

		public CancellationToken CancelToken { get { return _cts.Token; } }

		public void Refresh()
		{
			_fqlHelper.MakeAsyncFqlRequest(this);
		}

		public event EventHandler<FqlUpdateEventArgs> Update;

		public void OnResponseReceived(IFqlResponse response)
		{
			OnUpdate(new FqlUpdateEventArgs(response));
		}

		protected virtual void OnUpdate(FqlUpdateEventArgs args)
		{
			Update.Raise(this, args);
		}
	}
}
