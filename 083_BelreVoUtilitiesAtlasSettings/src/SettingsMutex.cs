using System;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Threading;

namespace BelreVo.Utilities.Atlas.Settings
{
    /// <summary>
    /// The server holds a named mutex for its lifetime, and clients probe it. The Local\ prefix
    /// keeps it per session, like the pipe.
    /// </summary>
    public static class SettingsMutex
    {
        private const string mutexName = @"Local\BelraFen_IsRunning";

        /// <summary>
        /// The caller must keep the returned Mutex alive and undisposed for as long as the server
        /// should appear to be running. Null means another process already owns it.
        /// </summary>
        public static Mutex ObtainLock()
        {
            Mutex mtx = null;
            try
            {
                bool ownershipWasObtained;
                mtx = new Mutex(true, mutexName, out ownershipWasObtained);
                if (ownershipWasObtained)
                {
                    // We got the lock. Until process exits or mutex dies, other processes will see the mutex as held.
                    return mtx;
                }
                else
                {
                    // Mutex existed. Some server somewhere holds the lock. Not our mutex, not our problem.
                    mtx.Dispose();
                    return null;
                }
            }
            catch
            {
                // Dispose the mutex if it was created, then pass the exception on to the caller.
                if (mtx != null)
                    mtx.Dispose();
                throw;
            }
        }

        // NB: used by client to check quickly whether the server is up
        public static bool IsServerMutexHeld()
        {
            try
            {
                // Opens the mutex, or creates it without taking ownership. If it is created here,
                // nobody held it and the wait below succeeds.
                using (var mtx = new Mutex(false, mutexName))
                {
                    // if mutex was not abandoned, WaitOne will return on its own
                    if (mtx.WaitOne(0))
                    {
                        // No one held the mutex. Release the fact that WaitOne locked the mutex.
                        mtx.ReleaseMutex();
                        return false;
                    }
                    else
                    {
                        // Other process holds mutex. Server is up. This is the normal success condition.
                        return true;
                    }
                }
            }
            catch (AbandonedMutexException)
            {
                // If WaitOne acquires an abandoned mutex, it throws. The server that held it is gone.
                return false;
            }
            catch (Exception)
            {
                // Any other failure is reported as not held, which sends the caller to the slower
                // process check.
                return false;
            }
        }
    }
}
