/*
 * Static hub for two process-wide hooks. After Initialize, each context change makes the persister
 * save. Service calls made with login enabled raise LoginCalled with a message and a listing of
 * the call stack. Initialize must run before context changes matter, since it creates the
 * persister and subscribes.
 */
using System;
using System.Diagnostics;
using System.Linq;
using BelreVo.Utilities.Atlas;
using BelraFen.Contracts;

namespace BelraFen
{
    public static class SystemEvents
    {
        private static IContextManager _contextManager;
        private static ILocalStore _persister;

        internal static Action<string> LoginCallback;

        public static void Initialize()
        {
            _persister = new Persister();
            _contextManager = ContextManager.Current;
            _contextManager.ContextChanged += OnContextChange;
        }

        private static void OnContextChange(object sender, ContextChangedEventArgs e)
        {
            try
            {
                // Errors are logged and not rethrown, so a failed save never reaches the code that
                // changed the context.
                _persister.Persist();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        internal static event EventHandler<LoginCalledEventArgs> LoginCalled;

        internal static void OnServiceCallWithLogin(string sourceInfo)
        {
            try
            {
                Log.Info("#LOGIN Service call made with login enabled");
                // Copying the delegate first keeps the null check and the invocation on the same
                // subscriber list.
                var handler = LoginCalled;
                if (handler != null)
                {
                    // Frame 0 is this method; removing the last entry drops the outermost frame.
                    // The message is sourceInfo, a blank line, then one method name per line.
                    var frames = new StackTrace().GetFrames().Select(frame => frame.GetMethod().Name).ToList();
                    frames.RemoveAt(frames.Count - 1);
                    var trace = String.Join("\n", frames);
                    var message = "";
                    if (!string.IsNullOrEmpty(sourceInfo))
                    {
                        message = sourceInfo + "\n\n";
                    }
                    message += trace;
                    handler(null, new LoginCalledEventArgs(message));
                }
            }
            catch (Exception)
            {
            }
        }

        internal class LoginCalledEventArgs : EventArgs
        {
            public readonly string Message;

            public LoginCalledEventArgs(string message)
            {
                Message = message;
            }
        }
    }
}
