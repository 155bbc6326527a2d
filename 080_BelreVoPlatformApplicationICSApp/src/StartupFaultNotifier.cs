using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.SYVAREL;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// Process-wide singleton that turns faulted, never-observed startup tasks into calls to
    /// registered fault listeners.
    /// </summary>
    internal class StartupFaultNotifier
    {
        private readonly HashSet<IFaultListener> _instanceReferences = new HashSet<IFaultListener>();
        private readonly Object _lockObject = new Object();

        static readonly ILog Log = LogManager.GetLogger(typeof(StartupFaultNotifier));

        StartupFaultNotifier()
        {
            // The handler is attached once, when the lazy instance is first created, and is never
            // detached.
            TaskScheduler.UnobservedTaskException += HandleUnobservedExceptionsFromTasks;
        }

        public static StartupFaultNotifier Instance
        {
            get { return InstanceLazy.Value; }
        }
        
        void HandleUnobservedExceptionsFromTasks(object sender, UnobservedTaskExceptionEventArgs args)
        {
            // Only the first inner exception of the flattened aggregate is checked, so a
            // listener-relevant fault behind another exception goes down the crash path.
            Exception listenerException = args.Exception.Flatten().InnerException as StaticResourceManagerException;
            listenerException = listenerException ?? args.Exception.Flatten().InnerException as SyvarelException;

            //check for exceptions from our key init tasks
            if (listenerException != null) 
            {
                //all exceptions that indicate a Crash and Burn situation should be devivered to the appropriate listeners
                
                //mark the task as handle, elseit will be rethrown on the finalizer thread
                args.SetObserved();
                // Copying the set under the lock lets a listener unregister itself during its
                // callback without invalidating the loop.
                IEnumerable<IFaultListener> clients;
                lock (_lockObject) // make a copy of the instance list so that our enumerator doesn't become invalid if a callee unregisters its listener in its handler.
                {
                    clients = new HashSet<IFaultListener>(_instanceReferences);
                }

                foreach (var fatalExceptionListener in clients)
                {
                    // Listeners run outside the lock, on whatever thread raises the
                    // unobserved-exception event.
                    fatalExceptionListener.SignalCriticalFault(listenerException);
                }
            }
            else
            {
                Log.Error("A fatal error has occured. A Task has faulted and was not observed.", args.Exception);
                // Any other unobserved fault is logged and then made to crash the process rather
                // than being silently swallowed.
                args.Exception.CrashOnNewThread(); 
            }
         
        }

        public void Register(IFaultListener instance)
        {
            if(instance == null) { throw new ArgumentNullException("instance");}
            lock (_lockObject)
            {
                _instanceReferences.Add(instance);
            }
        }

        public void Unregister(IFaultListener instance)
        {
            if (instance == null) { throw new ArgumentNullException("instance");}
            lock (_lockObject)
            {
                _instanceReferences.Remove(instance);
            }
        }

        /// <summary>
        /// Lazy with default settings is thread safe, so concurrent first accesses create a single
        /// instance and subscribe only once.
        /// </summary>
        static readonly Lazy<StartupFaultNotifier> InstanceLazy = new Lazy<StartupFaultNotifier>(() => new StartupFaultNotifier()); 
    }
}
