/*
 * Logs an exception and rethrows it wrapped in a TargetInvocationException, on the calling thread
 * or on a dedicated thread, and searches inner-exception chains for the deepest exception matching
 * a predicate. The two public static fields are process-wide state: FromCoiComponent picks the
 * throwing thread and ExceptionThrown keeps the last exception thrown.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Reflection;
    using System.Threading;

    public static class ExceptionExtentions
    {
        static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(ExceptionExtentions));

        public static bool FromCoiComponent = false;
        public static Exception ExceptionThrown = null;


        [ExcludeFromCodeCoverage]
        public static void CrashOnNewThread(this Exception ex)
        {
            // An AggregateException is first unwrapped to its base exception, so both the log
            // entry and the wrapper show the underlying failure.
            var aggregateEx = ex as AggregateException;
            if (aggregateEx != null)
                ex = aggregateEx.GetBaseException();
            
            Log.Error(ex);
            Action throwIt = () =>
                {
                    ExceptionThrown = ex;
                    throw new TargetInvocationException(ex.Message, ex);
                };
            // When set, the throw happens here on the caller's thread and the lines below never
            // run; otherwise the exception goes unhandled on a new thread, which under default
            // .NET behavior ends the process, while Join blocks the caller.
            if (FromCoiComponent)
                throwIt();
            var t = new Thread(throwIt.Invoke) {Name = "ICS ExceptionThrower"};
            t.Start();
            t.Join();
        }

        public static Exception GetInnerMostException(this Exception e, Predicate<Exception> selector)
        {
            Contract.Requires(e != null);
            Contract.Requires(selector != null);

            // Recursion tests the deepest exception first, so for a chain A -> B -> C where the
            // selector accepts A and B, B is returned; null means nothing matched.
            if (e.InnerException != null)
            {
                var result = e.InnerException.GetInnerMostException(selector);
                if (result != null)
                    return result;
            }

            return selector(e) ? e : null;
        }
    }
}
