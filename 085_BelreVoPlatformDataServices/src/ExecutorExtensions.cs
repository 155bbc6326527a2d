/*
 * Turns the callback-style AsyncExecute into a Task by passing a
 * ReceiverCallbackTaskCompletionSource as the callback; its task completes with the response. The
 * token overload also registers a handler that cancels both the task and the receiver's request.
 * Because both paths use TrySet, whichever comes first wins, and a response arriving after
 * cancellation is ignored.
 */
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using System.Threading;

namespace BelreVo.Platform.DataServices
{
    public static class ExecutorExtensions
    {
        public static Task<IResponse> ExecuteAsync(this IExecutor executor, IRequest request)
        {
            var tcs = new ReceiverCallbackTaskCompletionSource();                    

            executor.AsyncExecute(request, tcs);
            return tcs.Task;
        }

        public static Task<IResponse> ExecuteAsync(this IExecutor executor, IRequest request, CancellationToken token)
        {
            var tcs = new ReceiverCallbackTaskCompletionSource();

            var receiver = executor.AsyncExecute(request, tcs);
            
            // If the token is already canceled, Register runs this handler at once on the calling
            // thread.
            token.Register(() =>
            {
                tcs.Cancel();
                receiver.CancelRequest();
            });

            return tcs.Task;
        }
    }

    class ReceiverCallbackTaskCompletionSource : IReceiverCallback
    {
        private TaskCompletionSource<IResponse> tcs = new TaskCompletionSource<IResponse>();
        void IReceiverCallback.OnResponseReceived(IResponse response)
        {
            tcs.TrySetResult(response);
        }

        public Task<IResponse> Task
        {
            get { return tcs.Task; }
        }

        public void Cancel()
        {
            tcs.TrySetCanceled();
        }
    }
}
