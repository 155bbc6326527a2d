using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using EvtaTra.Utilities;

namespace DMUtilities
{
    public static class ExecutorExtensions
    {
        /// <summary>
        /// Exececutes a request async using the asynchronous pattern with the Task Parallel Library.
        /// </summary>
        /// <param name="executor">The executor.</param>
        /// <param name="request">The request.</param>
        /// <param name="token">Cancels the request.</param>
        /// <returns>An awaitable Task with an IResponse payload object.</returns>
        public static async Task<IResponse> ExecuteAsync(this IExecutor executor, IRequest request, CancellationToken token = default)
        {
            // The completion source acts as the receiver callback, turning the response callback
            // into an awaitable task.
            var tcs = new ReceiverCallbackTaskCompletionSource();
            var receiver = executor.AsyncExecute(request, tcs);

            // The registration is never disposed, so it lives as long as the token does. A token
            // that is already cancelled runs this at once.
            token.Register(() =>
            {
                try
                {
                    // The task is cancelled first, so the awaiting caller resumes even if
                    // cancelling the request itself fails or lags.
                    tcs.Cancel();
                    // The request is only cancelled on the STA thread and only while no response
                    // is ready.
                    if (MainThreadExecutor.AreOnStaThread && !receiver.IsResponseReady())
                    {
                        // Sometimes the request takes a while to process, which may delay the cancel operation.
                        receiver.CancelRequest();
                    }
                }
                catch (System.Exception ex)
                {
                    Logger.LogError("Failed to cancel the IExecutor request.", ex);
                }
            });

            // If a response and a cancel race, whichever is set first wins; the Try methods make
            // the second a no-op.
            return await tcs.Task;
        }
    }

    /// <summary>
    /// This class wraps a TaskCompletionSource and implements the IReceiverCallback interface. This allows
    /// us to exectute a request and obtain a Task implementation from the asynchronous calling pattern presented
    /// by the Data Service API libraries.
    /// </summary>
    class ReceiverCallbackTaskCompletionSource : IReceiverCallback
    {
        private readonly TaskCompletionSource<IResponse> _tcs = new TaskCompletionSource<IResponse>();

        void IReceiverCallback.OnResponseReceived(IResponse response)
        {
            // TrySetResult ignores a response arriving after cancellation instead of throwing.
            _tcs.TrySetResult(response);
        }

        public Task<IResponse> Task { get => _tcs.Task; }

        public void Cancel()
        {
            _tcs.TrySetCanceled();
        }
    }
}
