using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Threading;
using EvtaTra.Utilities;
using Application = System.Windows.Application;
using Delegate = System.Delegate;

namespace DMUtilities
{
    public static class ComObjectReleaser
    {
        #region Public Methods

        /// <summary>
        /// Releases a COM object and forces a garbage collection
        /// if <paramref name="deferForceGC"/> is false.
        ///
        /// NOTE: <paramref name="deferForceGC"/> is intended for use in cases
        /// where we're releasing many ComObjects simultaneously,
        /// in which case we should only call <see cref="ForceGarbageCollection"/>
        /// once or twice after releasing all objects.
        /// </summary>
        public static void Release(object comObject, bool deferForceGC = false, int expectingReferenceCount = int.MaxValue, bool forceReleaseUntilExpectedRefCount = false)
        {
            // Null or non-COM objects are ignored silently, before the argument check runs.
            if (IsNullOrNotAComObject(comObject))
                return;

            // The default int.MaxValue means any remaining count is acceptable, so the
            // extra-release branch never runs.
            if (expectingReferenceCount < 0)
            {
                throw new ArgumentException("Expecting reference count cannot be negative.");
            }

            try
            {
                int iReferenceCount = Marshal.ReleaseComObject(comObject);
                // ReleaseComObject returns the RCW's remaining count; for example, an expected
                // count of 0 with an actual count of 2 means two more releases are needed.
                if (iReferenceCount > expectingReferenceCount)
                {
                    Logger.LogDebug($"Referenece count after releasing COM object is higher than expected. Expected: {expectingReferenceCount}. Actual {iReferenceCount}.");
                    if (forceReleaseUntilExpectedRefCount)
                    {
                        bool shouldContinue = true;
                        int previousRefCount = iReferenceCount;
                        while (shouldContinue)
                        {
                            iReferenceCount = Marshal.ReleaseComObject(comObject);
                            // The loop also stops if the count does not fall, so it cannot spin
                            // forever.
                            if (iReferenceCount >= previousRefCount)
                            {
                                Logger.LogDebug("Calling ReleaseComObject failed to decrease the reference count.");
                                break;
                            }

                            previousRefCount = iReferenceCount;
                            shouldContinue = iReferenceCount > expectingReferenceCount;
                        }
                    }
                }

                // A deferred collection is left to the caller, for example BatchRelease.
                if (!deferForceGC)
                {
                    ForceGarbageCollection();
                }
            }
            catch (Exception ex)
            {
                Logger.LogDebug("Failed to release COM object", ex);
            }
        }

        public static void ReleaseIfNotNull(object comObject)
        {
            if (IsNullOrNotAComObject(comObject))
                return;

            try
            {
                // Only a single release is made, and no garbage collection follows.
                Marshal.ReleaseComObject(comObject);
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to release COM object", ex);
            }
        }

        /// <summary>
        /// Releases all COM objects from an array by calling <see cref="Release"/> on each COM object,
        /// and then calling <see cref="ForceGarbageCollection"/>
        /// </summary>
        public static void BatchRelease(object[] comObjectsToRelease)
        {
            // Nulls are skipped; one collection runs after all releases instead of one per object.
            foreach (var obj in comObjectsToRelease)
            {
                if (obj == null)
                    continue;

                Release(obj, deferForceGC: true);
            }

            ForceGarbageCollection();
        }

        /// <summary>
        /// Forces a garbage collection, waits for pending finalizers and collects again.
        /// </summary>
        public static void ForceGarbageCollection()
        {
            // The second collection frees objects whose finalizers ran during the wait.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();
        }

        /// <summary>
        /// Checks if the object is a proxy (RCW) for a COM object.
        /// </summary>
        /// <param name="obj">The object to check.</param>
        /// <returns>FALSE if not a COM object or if the check fails, otherwise TRUE.</returns>
        [DebuggerStepThrough]
        public static bool IsRcwAttachedTo(object obj)
        {
            if (IsNullOrNotAComObject(obj))
                return false;

            try
            {
                // The reference carried by the IUnknown pointer from GetIUnknownForObject is released
                // straight away; the RCW's own count is left as it was.
                IntPtr unknown = Marshal.GetIUnknownForObject(obj);
                Marshal.Release(unknown);
                return true;
            }
            catch (Exception ex)
            {
                // If Marshal.GetIUnknownForObject errors, we definitely do not have a live RCW
                Logger.LogDebug("Failed to check Rcw status", ex);
                return false;
            }
        }

        private static bool IsNullOrNotAComObject(object comObject) => comObject is null || !Marshal.IsComObject(comObject);

        #endregion
    }
}
