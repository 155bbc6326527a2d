/*
 * Reads and temporarily switches the service environment held by a COM environment manager object,
 * and reduces it to Production or Staging. GetCurrentEnvironment creates a new COM instance on
 * every call, reads ServiceEnvironment and releases the instance, so IsProduction and IsStaging
 * each pay that cost. The two enforcer factories return a disposable that switches the environment
 * when it is created and switches it back on Dispose, so they belong in a using block. Failures
 * are logged, never thrown, and reading falls back to Production.
 */
using EvtaTra.Utilities;
using BelreVo.Interop.Environment;
using System;
using System.Runtime.InteropServices;

namespace SDMUtilities.Utilities
{
    public static class EnvironmentManager
    {
        /// <summary>
        ///     Constants for EnvironmentType_t1.
        /// </summary>
        public enum EnvironmentType
        {
            /// <summary>
            ///     Production operating environment.
            /// </summary>
            Production = 0,
            /// <summary>
            ///     Staging operating environment.
            /// </summary>
            Staging = 1
        }

        public static EnvironmentType GetCurrentEnvironment()
        {
            try
            {
                var mgr = new EnvironmentManagerClass();
                var currentEnvironment = mgr.ServiceEnvironment;
                // The instance is released before the comparison, so it does not outlive this
                // call.
                Marshal.FinalReleaseComObject(mgr);
                // Any value other than STAGING maps to Production, and so does any failure caught
                // below.
                return currentEnvironment == EnvironmentType_t.EnvironmentType_t_STAGING ? EnvironmentType.Staging : EnvironmentType.Production;
            }
            catch (Exception ex)
            {
                Logger.LogError("Error creating EnvironmentManager instance or reading ServiceEnvironment property", ex);
                return EnvironmentType.Production;
            }
        }

        public static bool IsProduction()
        {
            return GetCurrentEnvironment() == EnvironmentType.Production;
        }

        public static bool IsStaging()
        {
            return GetCurrentEnvironment() == EnvironmentType.Staging;
        }

        public static IDisposable StagingEnforcer()
        {
            return new EnvironmentEnforcer(EnvironmentType_t.EnvironmentType_t_STAGING);
        }

        public static IDisposable ProductionEnforcer()
        {
            return new EnvironmentEnforcer(EnvironmentType_t.EnvironmentType_t_PRODUCTION);
        }


        private class EnvironmentEnforcer : IDisposable
        {
            private readonly EnvironmentType_t _desired;
            private readonly EnvironmentType_t _restore;
            private EnvironmentManagerClass _manager;

            /// <summary>
            /// Records the current environment in _restore and writes the desired one only when the
            /// two differ, so Dispose knows whether to write back.
            /// </summary>
            public EnvironmentEnforcer(EnvironmentType_t desired)
            {
                try
                {
                    _manager = new EnvironmentManagerClass();
                    _restore = _manager.ServiceEnvironment;
                    _desired = desired;
                }
                catch (Exception ex)
                {
                    Logger.LogError("Error creating EnvironmentManager instance or reading ServiceEnvironment property", ex);
                    // With both values equal, Dispose writes nothing back.
                    _restore = _desired = EnvironmentType_t.EnvironmentType_t_PRODUCTION;
                    return;
                }

                try
                {
                    if (_restore != _desired)
                    {
                        _manager.ServiceEnvironment = _desired;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError("Error changing current environment", ex);
                    // The switch did not happen, so setting _desired equal to _restore stops
                    // Dispose from writing the old value again.
                    _desired = _restore;
                }
            }

            /// <summary>
            /// Restores the recorded environment if this object changed it, then releases the COM
            /// instance and clears _manager, so a second Dispose only logs a warning.
            /// </summary>
            public void Dispose()
            {
                try
                {
                    if (_manager == null)
                    {
                        Logger.LogWarning("EnvironmentManager instance is null - probably already disposed");
                        return;
                    }
                    if (_restore != _desired)
                    {
                        _manager.ServiceEnvironment = _restore;
                    }

                    // Release the com object so that it isn't cached (which would mean that the COM object would never be destroyed). This was a perf optimization to make an expensive operation happen once.
                    Marshal.FinalReleaseComObject(_manager);
                    _manager = null;
                }
                catch (Exception ex)
                {
                    Logger.LogError("Error restoring environment or releasing EnvironmentManager COM object", ex);
                }
            }
        }
    }
}
