using OpenTracing;
using OpenTracing.Noop;
using OpenTracing.Util;

namespace BelreVo.OpenTracing
{
    /// <summary>
    /// Lets a call context override the global tracer, for example so tests can use their own
    /// tracer.
    /// </summary>
    public static class TracerInfo
    {
        public static ITracer GlobalTracer
        {
            // Returns the Tracer bound to the current call context, if there is one;
            // else returns the singleton OpenTracing.Util.GlobalTracer.Instance Tracer.
            get => AsyncLocalScopeManager<ITracer>.Active ?? global::OpenTracing.Util.GlobalTracer.Instance;

            // Allows for custom overriding of the GlobalTracer call context, basically ugly Tracer 'injection'
            // For setting a global tracer, use the register method on the OpenTracing.Util.GlobalTracer class
            // Passing in null makes the getter fall back to OpenTracing.Util.GlobalTracer.Instance
            set => AsyncLocalScopeManager<ITracer>.Active = value;
        }

        /// <summary>
        /// Ensures that Tracing becomes disabled..
        /// It simply sets the call context's GlobalTracer-ish (via <see cref="AsyncLocalScopeManager{T}"/> ) to a
        /// <see cref="NoopTracer"/> from <see cref="NoopTracerFactory.Create"/>.
        /// Beware that this will have side-effects for other code that gets executed
        /// on the same context after the call. (ex: other tests when combined in a single run).
        /// </summary>
        public static void UseNoOpTracer()
        {
            GlobalTracer = global::OpenTracing.Noop.NoopTracerFactory.Create();
        }
    }
}
