using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace ZalleVia
{
    /// <summary>
    /// Management of workstation mode - desktop or web.
    /// </summary>
    public static class WorkstationMode
    {
        /// <summary>
        /// Mode that a workstation is running at.
        /// </summary>
        public enum Mode
        {
            /// <summary>
            /// Desktop mode, supporting GM and GA plus Office integration.
            /// </summary>
            Desktop,

            /// <summary>
            /// Web mode, supporting GA plus Office integration.
            /// </summary>
            Web
        }

        /// <summary>
        /// Current workstation mode.
        /// </summary>
        public static Mode ActiveMode => ModeFromStandaloneOffice(StandaloneUtilities.IsStandaloneOfficeUser());

        /// <summary>
        /// Mode derived from the StandaloneOffice APV with ForceFetch. Do not use this for
        /// determining current workstation mode - it's proper use is only to determine "future"
        /// mode for cases like ALVATECInstaller where APV is stale because a move to web is done as part of a
        /// workstation upgrade to a new version.
        /// </summary>
        public static Mode ModeFromApvForceFetch =>
            ModeFromStandaloneOffice(AtlasProductValidity.IsAtlasFeatureActive("StandaloneOffice", forceNewValue: true));

        /// <summary>
        /// Gets the display name for the given mode.
        /// </summary>
        public static string GetDisplayName(Mode mode, bool shouldUseShortName = false)
        {
            // The short name drops the add-in suffix, for example "Web Workstation" instead of
            // "Web Workstation + Office Add-ins".
            switch (mode)
            {
                case Mode.Desktop:
                    return shouldUseShortName ? "Desktop Workstation" : "Desktop Workstation + Office Add-ins";
                case Mode.Web:
                    return shouldUseShortName ? "Web Workstation" : "Web Workstation + Office Add-ins";
                default:
                    // Reached only by a cast of an undefined value into Mode.
                    return "Unknown Workstation Mode";
            }
        }

        /// <summary>
        /// Sets the workstation mode that will be applied on a next full client restart. This does not force
        /// a restart, so if workstation mode should be set to Active, it should be followed by a forceful shutdown
        /// via DoForcedCompleteShutdown.
        /// </summary>
        public static void SetImminentMode(Mode mode)
        {
            // Stored as the StandaloneOffice flag: true means Web, false means Desktop.
            RegistryHelper.SetRegistryBoolSetting("OfficeIntegration", "StandaloneOffice", ModeToStandaloneOffice(mode));
        }

        /// <summary>
        /// Returns the user override for workstation mode, if any, or null if there is no override.
        /// </summary>
        public static Mode? GetOverrideMode()
        {
            // The existence check separates no override (null) from an override stored as false
            // (Desktop).
            if (RegistryHelper.RegistrySettingExists("OfficeIntegration", "StandaloneOfficeOverride"))
            {
                var standaloneOfficeValue =
                    RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "StandaloneOfficeOverride", false);
                return ModeFromStandaloneOffice(standaloneOfficeValue);
            }

            return null;
        }

        private static Mode ModeFromStandaloneOffice(bool isStandaloneOffice)
        {
            // The single mapping from the flag to a mode; ModeToStandaloneOffice must stay its
            // inverse.
            return isStandaloneOffice ? Mode.Web : Mode.Desktop;
        }

        private static bool ModeToStandaloneOffice(Mode mode)
        {
            return mode == Mode.Web;
        }

        /// <summary>
        /// Each pair is an executable name without ".exe" and the label shown to the user; several
        /// names may share a label.
        /// </summary>
        private static readonly Tuple<string, string>[] _BelreVoProcessNames = new Tuple<string, string>[]
        {
            Tuple.Create("fendemex32", "BelreVo for Windows"),
            Tuple.Create("Marquee", "BelreVo Workstation"),
            Tuple.Create("ALVATECWorkstation_x64", "BelreVo Workstation"),
            Tuple.Create("EXCEL", "Microsoft Excel"),
            Tuple.Create("OUTLOOK", "Microsoft Outlook"),
            Tuple.Create("POWERPNT", "Microsoft PowerPoint"),
            Tuple.Create("WINWORD", "Microsoft Word"),
            Tuple.Create("ALVATECEnv", "ALVATEC Environment"),
            Tuple.Create("ALVATECEnv2", "ALVATEC Environment")
        };

        /// <summary>
        /// Returns a list of processes which may be locking ALVATEC files (based on process names).
        /// Any list returned is purely advisory as we have no accurate way of finding any processes that
        /// may have open file handles which arre locking ALVATEC files.
        /// </summary>
        public static List<string> GetLockingAlvatecCandidates()
        {
            var returned = new List<string>();
            // Process names are looked up one by one, so each running match of every entry
            // produces its own line.
            foreach ((string exeName, string processName) in _BelreVoProcessNames)
            {
                var processes = Process.GetProcessesByName(exeName);
                foreach (var process in processes)
                {
                    returned.Add($"{processName} ({process.ProcessName}.exe)");
                    // Each Process holds a handle, so it is disposed once its name has been read.
                    process.Dispose();
                }
            }

            // An empty list only means no process with a listed name was running.
            return returned;
        }
    }
}
