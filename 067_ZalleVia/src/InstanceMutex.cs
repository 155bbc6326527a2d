using System.Threading;

namespace ZalleVia
{
    /// <summary>
    /// Management of per instance local mutex
    /// </summary>
    public static class InstanceMutex
    {
        /// <summary>
        /// Obtains the local mutex, or returns null if another instance in this session already holds it.
        /// </summary>
        public static Mutex ObtainLocalLock(string mutexName = "ZalleVia_IsRunning")
        {
            // Kept outside the try so the catch can dispose a mutex that was created before the
            // failure.
            Mutex mutex = null;
            try
            {
                // The Local\ prefix scopes the mutex to the current session.
                string mutexNameVariation = @"Local\" + mutexName;
                // Requests initial ownership; ownership is granted only when this call creates the
                // mutex.
                mutex = new Mutex(true, mutexNameVariation, out bool createdNew);
                if (!createdNew)
                {
                    // The handle to an existing mutex is released so this instance holds no
                    // reference to another's lock.
                    mutex.Dispose();
                    mutex = null;
                }

                // The caller owns the returned mutex and must keep it alive for as long as the
                // instance runs.
                return mutex;
            }
            catch
            {
                mutex?.Dispose();
                throw;
            }
        }
    }
}
