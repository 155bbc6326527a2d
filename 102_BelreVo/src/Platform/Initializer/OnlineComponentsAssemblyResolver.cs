/*
 * Installs, at most once, an AssemblyResolve handler that maps requested assembly names to file
 * paths read from component configuration. Install creates the configuration object by class id,
 * loads the user's current configuration, and builds a dictionary from each entry's uppercased
 * REFERENCEDIDENTITY value to its full path. Afterwards, whenever an assembly load fails, the
 * handler looks up the uppercased requested name and loads the mapped file, or returns null if
 * there is no entry.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;


namespace BelreVo.Platform.Initializer
{
    public class OnlineComponentsAssemblyResolver : IOnlineComponentsAssemblyResolver
    {
        private BelreVo.Interop.OnlineComponentsAPI.IConfigFile cfg;
        /// <summary>
        /// Static, so it is shared by every instance; because it is guarded by resolveLock,
        /// concurrent Install calls install only one handler.
        /// </summary>
        private static bool _installedAssemblyResolve = false;
        private static object resolveLock = new object();

        public void Install()
        {
            lock (resolveLock)
            {
                if (_installedAssemblyResolve)
                {
                    return;
                }
                _installedAssemblyResolve = true;

                var clsid = new Guid("EF43AB6D-72A7-4C51-A353-F967AB429078");
                Type configFileType;
                try
                {
                    configFileType = Marshal.GetTypeFromCLSID(clsid);
                }
                catch (PlatformNotSupportedException)
                {
                    // Where the process has no COM runtime, the program's own class of that id,
                    // beside the interface, is made directly: no COM object.
                    configFileType = Array.Find(typeof(BelreVo.Interop.OnlineComponentsAPI.ConfigFile).Assembly.GetTypes(), t => t.IsClass && t.GUID == clsid);
                }
                cfg = (BelreVo.Interop.OnlineComponentsAPI.ConfigFile)Activator.CreateInstance(configFileType);
                cfg.LoadFromUsersCurrentConfig(true);

                var guids = (string[])cfg.GetGuids();
                var assemMapping = new Dictionary<string, string>();
                foreach (string guid in guids)
                {
                    var keys = (string[])cfg.GetKeys(guid);
                    if (keys != null && Array.Exists(keys, key => key == "REFERENCEDIDENTITY"))
                    {
                        // Uppercasing here and in the lookup makes matching case-insensitive, so a
                        // requested name that differs only in case still finds its entry; if two
                        // entries share an identity, the later one's path wins.
                        assemMapping[((string)cfg.GetKeyValue(guid, "REFERENCEDIDENTITY")).ToUpperInvariant()] = (string)cfg.GetFullPathFromGuid(guid);
                    }
                }

                AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
                {
                    if (assemMapping.TryGetValue(args.Name.ToUpperInvariant(), out var assemFile))
                    {
                        return Assembly.UnsafeLoadFrom(assemFile);
                    }
                    return null;
                };
            }
        }
    }
}
