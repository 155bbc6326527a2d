/*
 * Builds the browser's action set from four collaborators and exposes it only through the
 * BrowserActions interface. Each action forwards to a single collaborator call and keeps no checks
 * or state of its own, so any ordering or threading rules are those of the browser control, zoom
 * state and report refresher.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Browser.Settings;

namespace BelreVo.Platform.Browser
{
    public static class BrowserActionsFactory
    {
        /// <summary>
        /// None of the four arguments is checked; a null one fails only when an action that uses it
        /// is called.
        /// </summary>
        public static BrowserActions Create(AxBrowserMpFunctions browser, EventExecutor eventExecutor, ReportRefresher reportRefresher, ZoomState zoomState)
        {
            return new BrowserActionsImpl(browser, eventExecutor, reportRefresher, zoomState);
        }

        /// <summary>
        /// Editing, loading, navigation, focus and the developer tools go to the browser control;
        /// zoom steps by 1.0 through the zoom state that the window keeps; printing goes to the
        /// page's print handler, else the control prints; refreshing goes to the report refresher.
        /// </summary>
        private class BrowserActionsImpl : BrowserActions
        {
            private readonly AxBrowserMpFunctions browser;
            private readonly EventExecutor eventExecutor;
            private readonly ReportRefresher reportRefresher;
            private readonly ZoomState zoomState;

            public BrowserActionsImpl(AxBrowserMpFunctions browser, EventExecutor eventExecutor, ReportRefresher reportRefresher, ZoomState zoomState)
            {
                this.browser = browser;
                this.eventExecutor = eventExecutor;
                this.reportRefresher = reportRefresher;
                this.zoomState = zoomState;
            }

            public void Copy() => browser.Copy();
            public void Delete() => browser.Delete();
            public void SelectAll() => browser.SelectAll();
            public void Paste() => browser.Paste();
            public void Cut() => browser.Cut();
            public void Redo() => browser.Redo();
            public void Undo() => browser.Undo();
            /// <summary>
            /// ZoomIn and ZoomOut move the level relative to its current value: from 0.0, two
            /// ZoomIn calls and one ZoomOut leave 1.0. No bounds are enforced here.
            /// </summary>
            public void ZoomIn() => zoomState.ZoomLevel += 1.0;
            public void ZoomOut() => zoomState.ZoomLevel -= 1.0;
            /// <summary>
            /// ZoomReset sets an absolute 0.0 rather than undoing steps, so earlier steps do not
            /// affect the result.
            /// </summary>
            public void ZoomReset() => zoomState.ZoomLevel = 0.0;
            public void SetFocus(bool setFocus) => browser.SetFocus(setFocus);
            public void Reload() => browser.Reload();
            public void ForceReload() => browser.ForceReload();
            /// <summary>
            /// Stop maps to StopLoad on the control, unlike the other load actions, whose names
            /// match the control's methods.
            /// </summary>
            public void Stop() => browser.StopLoad();
            /// <summary>
            /// Refresh is kept apart from Reload above: it never touches the control, only the
            /// report refresher.
            /// </summary>
            public void Refresh() => reportRefresher.Refresh();
            public void RefreshFromUserInteraction() => reportRefresher.RefreshFromUserInteraction();
            public void GoBack() => browser.GoBack();
            public void GoForward() => browser.GoForward();
            public void Print() => eventExecutor.OnPrint();
            public void LaunchInspector() => browser.LaunchInspector();
            public void ViewSource() => browser.ViewSource();
            public void ForceGarbageCollection() => browser.ForceGarbageCollection();
        }
    }
}
