/*
 * Stores a browser's zoom level under one BrowserState key and keeps the browser control in step
 * with it. The constructor sets a missing key to zero, then pushes the stored level to the
 * browser. The setter writes the state first and then the browser.
 */
using System;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.Settings
{
    public class ZoomState
    {
        private const string ZOOM_KEY = "_ZOOM_LEVEL";
        private const double DEFAULT_ZOOM = 0;

        private readonly BrowserState? state;
        private readonly AxBrowserMpFunctions browser;

        public ZoomState(BrowserState? state, AxBrowserMpFunctions browser)
        {
            this.state = state;
            this.browser = browser;

            if (null != state && !state.ContainsKey(ZOOM_KEY))
            {
                state.SetValue(ZOOM_KEY, DEFAULT_ZOOM);
            }

            browser.ZoomLevel = ZoomLevel;
        }

        public double ZoomLevel
        {
            get
            {
                try
                {
                    return Convert.ToDouble(state!.GetValue(ZOOM_KEY));
                }
                catch (Exception ex)
                {
                    Log.Error("Failed to convert browser state zoom to double", ex);
                    return DEFAULT_ZOOM;
                }
            }

            set
            {
                state!.SetValue(ZOOM_KEY, value);
                browser.ZoomLevel = value;
            }
        }
    }
}
