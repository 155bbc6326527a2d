/*
 * Loads a native component once, picking the 32-bit or 64-bit identifier to match the process, and
 * exposes its IsCriticalDirReachable export through a Try-pattern method. A load failure is only
 * logged in the static constructor. A later call that fails is caught and reported as false, with
 * val also false.
 */
using BelreVo.Interop.OnlineComponentsAPI;
using System;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Atlas
{
    public class PrometheusLib
    {
        private const string PrometheusLibUuid32Bit = "{37C38B6D-E785-4a16-A6D9-A2D728C64591}";
        private const string PrometheusLibUuid64Bit = "{CDBD8D03-11D2-46DC-A672-CEB7D92EC23B}";
        [DllImport("PrometheusLib.fvm", CallingConvention = CallingConvention.StdCall, EntryPoint = "IsCriticalDirReachable")]
        private static extern bool isCriticalDirReachablex86();
        [DllImport("PrometheusLib_x64.fvm", CallingConvention = CallingConvention.StdCall, EntryPoint = "IsCriticalDirReachable")]
        private static extern bool isCriticalDirReachablex64();

        static PrometheusLib()
        {
            try
            {
                ComponentLoaderClass loader = new ComponentLoaderClass();
                if (Environment.Is64BitProcess)
                {
                    loader.LoadComponent(PrometheusLibUuid64Bit, out _);
                }
                else
                {
                    loader.LoadComponent(PrometheusLibUuid32Bit, out _);
                }
            }
            catch (Exception ex)
            {
                Log.Error($"Failed to load PrometheusLib.fvm", ex);
            }
        }

        /// <summary>
        /// The return value tells whether the native call succeeded, and val carries the function's
        /// answer only when it is true, so callers must check the return before trusting val.
        /// </summary>
        public static bool TryGetCriticalDirAccessibility(out bool val)
        {
            try
            {
                // Bitness selects the import bound to the matching module file. A missing module
                // or entry point throws here and is caught below.
                val = Environment.Is64BitProcess ? isCriticalDirReachablex64() : isCriticalDirReachablex86();
                return true;
            }
            catch (Exception ex)
            {
                Log.Error($"Failed to invoke isCriticalDirReachable function in PrometheusLib.fvm", ex);
                val = false;
                return false;
            }
        }
    }
}
