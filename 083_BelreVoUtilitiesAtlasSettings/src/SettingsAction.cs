/*
 * Routes each settings request to the server through one shared, lazily created ServiceProxy
 * guarded by a lock. Each public method wraps its channel call in a SettingsAction and calls
 * GetResult. GetResult times the first setting request, then runs the call either inline or, when
 * blocking is enabled in the registry and on the calling thread, on a thread-pool thread while the
 * caller waits. A failed call resets the proxy, optionally after making sure the server is
 * running, and is retried up to MaxTries more times before an exception is thrown. Pings skip the
 * server check, because that check itself pings.
 */
using BelreVo.Utilities.Atlas.Settings;
using Microsoft.Win32.SafeHandles;
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace BelreVo.Utilities.Atlas.Settings
{
    /// <summary>
    /// This class shares one open connection with the server.
    /// It will open, if necessary, or reset a broken connection to make a request.
    /// </summary>
    internal class SettingsAction
    {
        /// <summary>
        /// The retry loops run tries 0 through MaxTries inclusive, so 2 means three attempts in
        /// all.
        /// </summary>
        private const int MaxTries = 2;
        /// <summary>
        /// Deferred channel call. Void operations return null, so every request fits one
        /// Func&lt;Object&gt; shape.
        /// </summary>
        private readonly Func<Object> _getResult;

        //lock for creating the shared proxy SettingsAction.Proxy
        private static object _proxyLock = new object();
        /// <summary>
        /// One proxy is shared by all threads and all SettingsClient instances. Only Proxy and
        /// ResetProxy touch it, and both do so under _proxyLock.
        /// </summary>
        private static ServiceProxy _proxy;
        /// <summary>
        /// Set through ActionBlocker. Being ThreadStatic, each thread sees its own value, so
        /// setting it on one thread does not change how requests on another thread run.
        /// </summary>
        [ThreadStatic]
        internal static bool ShouldBlock = false;
        /// <summary>
        /// Win32 INFINITE timeout, so the blocking path waits for the worker with no time limit.
        /// </summary>
        private const int INFINITE = -1;
        private readonly string _debugMessage;

        //booleans for registry settings of whether blocking is enabled, and whether the first call 
        //made has been logged yet.
        private static bool EnableBlocking = RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "BlockSettingsThreadOnInit", true);
        /// <summary>
        /// Becomes true once the first timed setting request completes, so later requests skip the
        /// FirstSetting timer.
        /// </summary>
        private static bool _haveLoggedFirstResult = false;

        // Used to wait for the worker thread's result when blocking is enabled.
        [DllImport("kernel32", SetLastError = true)]
        private static extern int WaitForSingleObject(SafeWaitHandle handle, int milliseconds);

        /// <summary>
        /// A null label, as ping and operation calls pass, suppresses the per-request debug log
        /// line.
        /// </summary>
        private SettingsAction(Func<Object> getResult, string debugMessage = null)
        {
            _getResult = getResult;
            _debugMessage = debugMessage;
        }

        /// <summary>
        /// Closes gracefully rather than aborting, and clears the shared proxy so the next request
        /// builds a fresh one through Proxy.
        /// </summary>
        public static void CloseConnection()
        {
            ResetProxy(false);//closes the proxy connection and removes references to server
        }

        public static string GetValue(string name, string value)
        {
            var debugMessage = "GetValue(" + name + ", " + value + ")";
            // The lambda reads Proxy each time it runs, so a retry after ResetProxy uses the newly
            // created proxy instead of the faulted one.
            return (string)new SettingsAction(() => Proxy.MyChannel.GetValue(name, value), debugMessage).GetResult();
        }

        public static string GetSettings(string path)
        {
            var debugMessage = "GetSettings(" + path + ")";
            return (string)new SettingsAction(() => Proxy.MyChannel.GetSettings(path), debugMessage).GetResult();
        }

        public static string GetDefaults()
        {
            var debugMessage = "GetDefaults()"; ;
            return (string)new SettingsAction(() => Proxy.MyChannel.GetDefaults(), debugMessage).GetResult();
        }

        public static void SetValue(string path, string name, string value)
        {
            var debugMessage = "SetValue(" + path + ", " + name + ", " + value + ")";
            // The lambda returns null only to fit the shared shape, and GetResult's value is
            // discarded.
            new SettingsAction(() => { Proxy.MyChannel.SetValue(path, name, value); return null; }, debugMessage).GetResult();
        }

        public static void RestoreSingleDefault(string path, string name)
        {
            var debugMessage = "RestoreSingleDefault(" + path + ", " + name + ")";
            new SettingsAction(() => { Proxy.MyChannel.RestoreSingleDefault(path, name); return null; }, debugMessage).GetResult();
        }

        public static void RestoreDefaults(string path)
        {
            var debugMessage = "RestoreDefaults(" + path + ")";
            new SettingsAction(() => { Proxy.MyChannel.RestoreDefaults(path); return null; }, debugMessage).GetResult();
        }

        public static bool PingServer()
        {
            // Passing false means a failed ping resets the proxy and retries without calling
            // ServerManager.EnsureServerIsRunning, which would ping again. It also keeps pings out
            // of first-request timing.
            return (bool)new SettingsAction(() => Proxy.MyChannel.IsAlive()).GetResult(false);
        }


        public static string OperationStart(string serializedStartArgs)
        {
            // Operation calls carry no debug label. They still count as setting requests, so one
            // of them can be the first request that gets timed.
            return (string) new SettingsAction(() => Proxy.MyChannel.OperationStart(serializedStartArgs)).GetResult();
        }


        public static void OperationEnd(string operationId, string serializedEndArgs = null)
        {
            new SettingsAction(() => { Proxy.MyChannel.OperationEnd(operationId, serializedEndArgs); return null; }).GetResult();
        }

        public static string Command(string args)
        {
            // The label omits args, so command contents are not written to the debug log.
            string debugMessage = "Command()"; ;
            return (string)new SettingsAction(() => Proxy.MyChannel.Command(args), debugMessage).GetResult();
        }

        private static ServiceProxy Proxy
        {
            get
            {
                // Creation and ResetProxy share this lock, so a proxy is never being created and
                // reset at the same moment.
                lock (_proxyLock)
                {
                    if (_proxy == null)
                    {
                        _proxy = new ServiceProxy();
                    }
                    return _proxy;
                }
            }
        }

        /// <summary>
        /// isSettingRequest also serves as the relaunch flag passed to the retry loops. It is true
        /// for settings and operation calls and false only for pings.
        /// </summary>
        private object GetResult(bool isSettingRequest = true)
        {
            if (_debugMessage != null) Log.Debug(OperationMessage());

            // Time and log the first setting request to the settings server; later requests are not timed.
            var timer = !_haveLoggedFirstResult && isSettingRequest ? FirstSettingTimer() : null;

            // The blocking path needs both the registry switch (default true) and this thread's
            // ShouldBlock. Otherwise the call runs inline on the caller's thread.
            var result = EnableBlocking && ShouldBlock ? GetResultWithBlocking(isSettingRequest) : GetResultWithoutBlocking(isSettingRequest);

            // If timing was enabled, stop the timer and prevent this if block from being run in the future.
            if (null != timer)
            {
                // Reached only when a result comes back. If the request throws, the flag stays
                // false and the next setting request is timed instead.
                _haveLoggedFirstResult = true;
                timer.Stop();
            }

            return result;
        }

        private AtlasAndUsageTimer FirstSettingTimer()
        {
            return Timing.NewAtlasAndUsageTimer(TimingEvent.FirstSetting, "First AtlasSetting request [" + _debugMessage + "]");
        }

        private string OperationMessage()
        {
            return "#OPERATION  " + _debugMessage;
        }

        //Try to get the result; on failure, optionally make sure the server is running, reset the proxy and retry.
        private object GetResultWithoutBlocking(bool attemptRelaunchOnFailure = true)
        {
            // Each failed attempt optionally ensures the server runs, then resets the proxy as
            // faulted so it is aborted. An exception thrown by EnsureServerIsRunning itself
            // escapes the loop at once, with no further tries.
            for (int tries = 0; tries <= MaxTries; ++tries)
            {
                try
                {
                    return _getResult();
                }
                catch (Exception)
                {
                    if (attemptRelaunchOnFailure)
                    {
                        ServerManager.EnsureServerIsRunning();
                    }
                    ResetProxy(true);
                }
            }
            // Reached only after MaxTries + 1 attempts have each thrown.
            throw new Exception("AtlasSettings WCF retry count exceeded.");
        }

        //Fetch the result on a thread-pool thread and wait for it, with the same retry handling as above.
        private object GetResultWithBlocking(bool attemptRelaunchOnFailure = true)
        {
            // Same retry shape as the inline path; only the way a single attempt runs differs.
            for (var tries = 0; tries <= MaxTries; ++tries)
            {
                try
                {
                    object result;
                    Exception innerException;
                    using (var handle = new ManualResetEvent(false))
                    {
                        result = null;
                        innerException = null;
                        // The worker stores either the result or the exception in the captured
                        // locals, then signals the event. The caller reads them only after the
                        // wait returns.
                        ThreadPool.QueueUserWorkItem(o =>
                        {
                            try
                            {
                                result = _getResult();
                            }
                            catch (Exception e)
                            {
                                innerException = e;
                            }
                            // An exception from Set is swallowed, so it does not surface on the
                            // thread-pool thread.
                            try
                            {
                                handle.Set();
                            }
                            catch
                            {
                            }
                        });

                        // Blocks with no timeout until the worker signals. The using block
                        // disposes the event only after this wait returns.
                        WaitForSingleObject(handle.SafeWaitHandle, INFINITE);

                        if (innerException != null)
                        {
                            // Rethrows the worker's exception on the caller's thread, so the catch
                            // below applies the same reset-and-retry logic.
                            throw innerException;
                        }
                        return result;
                    }
                }
                catch (Exception)
                {
                    if (attemptRelaunchOnFailure)
                    {
                        ServerManager.EnsureServerIsRunning();
                    }
                    ResetProxy(true);
                }
            }
            throw new Exception("AtlasSettings WCF retry count exceeded.");
        }

        //Closes (or, if faulted, aborts) the proxy and sets it to null so that the Proxy property recreates it on the next request.
        private static void ResetProxy(bool isFaulted)
        {
            lock (_proxyLock)
            {
                if (_proxy == null)
                {
                    // There is nothing to reset when no proxy exists, for example after an earlier
                    // reset or a second CloseConnection.
                    return;
                }
                // A graceful Close is tried only when the proxy is not known to be faulted. If
                // Close throws, the proxy is treated as faulted and aborted instead.
                if (!isFaulted)
                {
                    try
                    {
                        _proxy.Close();
                    }
                    catch
                    {
                        isFaulted = true;
                    }
                }
                try
                {
                    if (isFaulted)
                    {
                        _proxy.Abort();
                    }
                }
                catch (Exception e)
                {
                    Log.Error("Proxy abort failure", e);
                }
                // Cleared even when Abort threw, so the next request always builds a new proxy.
                _proxy = null;
            }
        }
    }
}
