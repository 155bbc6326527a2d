/*
 * Exposes profile-optimization control to COM through IUnknown under a fixed GUID: callers set a
 * directory first, then start named profiles.
 */
using System;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.ProfileOptimization
{
    [Guid("B3DF43AC-1CE4-4c95-9BC8-C4C1A30CC4C5")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [ComVisible(true)]
    public interface IBelreVoCLRProfileOptimizer
    {
        void SetProfileDir(string profileDir);
        void StartProfile(string profileName);
    }
}
