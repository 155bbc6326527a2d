/*
 * Combines which parsing modes the available features permit with the user's stored parsing mode
 * to give the mode that actually applies. Create reads the manual and automatic parsing features,
 * treating an absent or unavailable feature as not permitted.
 */
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class ParsingModeSetting
    {
        private readonly bool _manualEnabled;
        private readonly bool _autoEnabled;

        public static ParsingModeSetting? Create(Features availableFeatures)
        {
            if (availableFeatures == null)
            {
                return null;
            }

            var f1 = availableFeatures.Fetch(Features.ManualParsingFeatureName);
            var f2 = availableFeatures.Fetch(Features.AutoParsingFeatureName);
            var b1 = f1 != null && f1.IsEnabled;
            var b2 = f2 != null && f2.IsEnabled;
            return new ParsingModeSetting(b1, b2);
        }

        public ParsingModeSetting(bool manualPermitted, bool autoPermitted)
        {
            _manualEnabled = manualPermitted;
            _autoEnabled = autoPermitted;
        }

        public bool IsParsingDisabled
        {
            get { return !_manualEnabled && !_autoEnabled; }
        }

        public ParsingModeType ActualMode
        {
            get
            {
                // Automatic falls back to Manual when only manual parsing is permitted, or to
                // Disabled when neither is; any other stored mode is kept only while manual
                // parsing is permitted, else it becomes Disabled. Example: stored Automatic, auto
                // off, manual on gives Manual.
                var mode = OutlookSidebarSettings.ParsingMode.Value;
                if (mode == ParsingModeType.Automatic)
                {
                    if (!_autoEnabled)
                    {
                        if (_manualEnabled)
                        {
                            mode = ParsingModeType.Manual;
                        }
                        else
                        {
                            mode = ParsingModeType.Disabled;
                        }
                    }
                }
                else if (!_manualEnabled)
                {
                    mode = ParsingModeType.Disabled;
                }

                return mode;
            }
        }
    }
}
