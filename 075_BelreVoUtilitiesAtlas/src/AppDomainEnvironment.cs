/*
 * Sets the WPF Application's ShutdownMode to OnExplicitShutdown, so the application ends only on
 * an explicit Shutdown call and not when its windows close. A feature flag or a registry value
 * picks one of three modes: change an existing Application only, change it or create one, or do
 * nothing. Any exception is logged and swallowed, so callers never see a failure.
 */
using System;

namespace BelreVo.Utilities.Atlas
{
    public static class AppDomainEnvironment
    {
        public static void FixShutdownMode()
        {
            try
            {
                // The mode is worked out again on every call; e.g. with the feature off and no
                // registry value, only an existing Application is changed.
                switch (GetShutdownFixMode())
                {
                    case ShutdownFixMode.IfNotNull:
                        if (ApplicationExists())
                        {
                            FixCurrentApplication();
                        }
                        break;

                    case ShutdownFixMode.FullFix:
                        FixShutdownModeFull();
                        break;

                    case ShutdownFixMode.DoNothing:
                        return;
                }
            }
            catch (Exception ex)
            {
                Log.Error("FixShutdownMode failed: " + ex);
            }
        }

        private static void FixShutdownModeFull()
        {
            if (ApplicationExists())
            {
                FixCurrentApplication();
                return;
            }

            // Constructing an Application makes it Application.Current, so the object needs no
            // variable; WPF allows one per AppDomain, which is why an existing one is changed
            // instead.
            new System.Windows.Application()
            {
                ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown
            };
        }

        private static ShutdownFixMode GetShutdownFixMode()
        {
            if (AtlasProductValidity.IsAtlasFeatureActive("WpfAppFix"))
            {
                return ShutdownFixMode.FullFix;
            }

            const string regKey = "OfficeIntegration";
            const string regName = "FixWpfAppShutdown";
            // With the feature flag off: no registry value gives IfNotNull, value 0 gives
            // DoNothing, and any other value, e.g. 1, gives FullFix.
            bool regValueExists = RegistryHelper.RegistrySettingExists(regKey, regName);
            int regValue = 0;

            if (regValueExists)
            {
                regValue = RegistryHelper.GetRegistryIntSetting(regKey, regName);
            }

            if (!regValueExists)
            {
                return ShutdownFixMode.IfNotNull;
            }

            if (regValue == 0)
            {
                return ShutdownFixMode.DoNothing;
            }

            return ShutdownFixMode.FullFix;
        }

        private static bool ApplicationExists()
        {
            return System.Windows.Application.Current != null;
        }

        private static void FixCurrentApplication()
        {
            System.Windows.Application.Current.ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown;
        }

        private enum ShutdownFixMode
        {
            DoNothing,
            IfNotNull,
            FullFix
        }
    }
}
