// Stand-in for the FQL client's asynchronous side: a fetch runs in the background and its
// response is received, or cancelled, later (Client.Fetch does the work).
using System.Threading.Tasks;

namespace BelreVo.Interop.FQLDLL
{
    public interface IReceiver
    {
        /// <summary>The response, waiting at most the given milliseconds; null when none came.</summary>
        IResponse Receive(uint timeoutMs);

        void Cancel();
    }

    public interface IClient
    {
        void SetAppName(string appName);

        void SetMaximumConcurrentRequests(int maximum);

        IReceiver FetchAsync(IRequestBase request, object context);
    }

    public class ClientClass : Client, IClient
    {
        public int MaximumConcurrentRequests { get; private set; }

        public void SetMaximumConcurrentRequests(int maximum)
        {
            MaximumConcurrentRequests = maximum;
        }

        public IReceiver FetchAsync(IRequestBase request, object context)
        {
            return new Receiver(Task.Run(() => Fetch(request)));
        }

        private sealed class Receiver : IReceiver
        {
            private readonly Task<IResponse> _fetch;
            private volatile bool _cancelled;

            public Receiver(Task<IResponse> fetch)
            {
                _fetch = fetch;
            }

            public IResponse Receive(uint timeoutMs)
            {
                var waited = _fetch.Wait(timeoutMs > int.MaxValue ? -1 : (int)timeoutMs);
                return waited && !_cancelled ? _fetch.Result : null;
            }

            public void Cancel()
            {
                _cancelled = true;
            }
        }
    }
}
