/*
 * Wraps System.Runtime.ProfileOptimization behind a COM-visible class whose state is all static,
 * so every instance shares one directory flag and one per-name counter under a single lock.
 * SetProfileDir must run first; StartProfile returns silently until then, and each name gets at
 * most three numbered profiles.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime;

namespace BelreVo.Platform.ProfileOptimization
{
    public class Optimizer : IBelreVoCLRProfileOptimizer
    {
        private static Dictionary<string, int> requestedProfiles = new Dictionary<string, int>();
        /// <summary>
        /// Set before directory creation is attempted, so a failed CreateDirectory still counts as
        /// set, later SetProfileDir calls are ignored, and StartProfile proceeds although no
        /// profile root was set.
        /// </summary>
        private static bool directorySet = false;
        private static object optimizerLock = new Object();
        private const int maxProfiles = 3;

        public Optimizer()
        {
        }

        public void SetProfileDir(string profileDir)
        {
            lock (Optimizer.optimizerLock)
            {
                if (!Optimizer.directorySet)
                {
                    Optimizer.directorySet = true;

                    bool success = false;
                    try
                    {
                        Directory.CreateDirectory(profileDir);
                        success = true;
                    }
                    catch (IOException)
                    {
                    }
                    catch (UnauthorizedAccessException)
                    {
                    }

                    if (success == true)
                    {
                        System.Runtime.ProfileOptimization.SetProfileRoot(profileDir);
                    }
                }
            }
        }

        public void StartProfile(string profileName)
        {
            int profileNumber;

            lock (Optimizer.optimizerLock)
            {
                if (!Optimizer.directorySet)
                {
                    return;
                }

                if (Optimizer.requestedProfiles.TryGetValue(profileName, out int requestCount) == true &&
                    requestCount >= Optimizer.maxProfiles)
                {
                    return;
                }

                if (Optimizer.requestedProfiles.TryGetValue(profileName, out int requestCount2) == false)
                {
                    Optimizer.requestedProfiles[profileName] = 0;
                }
                // Counter starts at 0 so the first request yields 1; for example "App" produces
                // App.1, App.2, App.3, then further calls return at the check above.
                profileNumber = ++Optimizer.requestedProfiles[profileName];
            }

            // Runs outside the lock, using the number captured inside it.
            System.Runtime.ProfileOptimization.StartProfile(profileName + "." + profileNumber);
        }
    }
}
