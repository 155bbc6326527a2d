/*
 * Holds one value of type T per asynchronous flow, so each async context reads and replaces its
 * own Active value.
 */
using System.Threading;

namespace BelreVo.OpenTracing
{
    public static class AsyncLocalScopeManager<T> where T : class
    {
        private static readonly AsyncLocal<T> _current = new AsyncLocal<T>();

        public static T Active
        {
            get { return _current.Value; }
            set { _current.Value = value; }
        }
    }
}
