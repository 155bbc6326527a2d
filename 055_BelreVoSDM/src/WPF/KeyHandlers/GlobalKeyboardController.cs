/*
 * Process-wide keyboard controller that lets callbacks run only while the application's active
 * window is the foreground window. The single instance is created on first access of Instance.
 */
using EvtaTra.Utilities;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Favorites;
using System;
using Keys = System.Windows.Forms.Keys;

namespace BelreVo.SDM.WPF.KeyHandlers
{
    public class GlobalKeyboardController : KeyboardControllerBase
    {
        private static GlobalKeyboardController _instance;
        public static GlobalKeyboardController Instance => _instance ?? (_instance = new GlobalKeyboardController());

        protected override bool ShouldHandleCallback()
        {
            try
            {
                // Any exception is logged as a warning and treated as not foreground, so callbacks
                // are skipped.
                return AppEnvironment.Instance.IsActiveWindowForegroundWindow;
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Failed to check if callback should be handled", ex, 3);
                return false;
            }
        }
    }
}
