/*
 * Hosts the shared PanesControl in an Office custom task pane that belongs to one application
 * window. The pane is rebuilt when the active window changes, and its size and dock position are
 * restored from stored docking settings. Load fetches or creates those settings before the first
 * pane is built, because ApplySettings reads them. Visibility events attach the control to its
 * WinformAxHost only while the pane is shown, and they persist the dock position when the pane
 * closes. A VisibilitySink raises the shared _ignoreVisibilityChanges flag around programmatic
 * show, hide and rebuild steps, so those steps neither persist nor notify. A motion sensor follows
 * the docked or floating window and tells the current pane when that window moves.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Globalization;
using BelreVo.Interop.TaskPaneManager;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using Office = Microsoft.Office.Core;
using BelreVo.TaskPane.Manager.Controls;
using BelreVo.TaskPane.Manager.Handlers;
using BelreVo.TaskPane.Popout;
using BelreVo.TaskPane.Popout.Model;

namespace BelreVo.TaskPane.Manager.Containers
{
    public partial class CustomTaskPaneContainer : ContainerBase
    {
        /// <summary>
        /// Returns a window handle on demand. The container calls it every time rather than caching
        /// it, so the answer reflects the window that is active now.
        /// </summary>
        public delegate IntPtr WindowCallback();

        /// <summary>
        /// Key passed to DockingSettings both to fetch saved settings and to create new defaults.
        /// </summary>
        public const string SettingsRegistryKey = "DockSettings";

        private readonly WindowCallback _activeWindowDelegate;
        /// <summary>
        /// Window the current pane was created in. It is IntPtr.Zero until the first pane exists
        /// and is compared with the callback's result to detect a window switch.
        /// </summary>
        private IntPtr _activeWindowHandle;
        private readonly WindowCallback _floatingWindowDelegate;

        private Office.CustomTaskPane _customTaskPane;
        /// <summary>
        /// Id of the WinformAxHost inside the current pane, used to look it up in
        /// WinformAxHostRegister.
        /// </summary>
        private int _customTaskPaneId;
        /// <summary>
        /// Last known visibility, kept in step by the Visible setter and the visible-state handler.
        /// </summary>
        private bool _isVisible;
        /// <summary>
        /// True while PanesControl sits inside the current host.
        /// </summary>
        private bool _isAttachedToHost;

        /// <summary>
        /// Raised by VisibilitySink. While it is true, the Visible setter does nothing, and
        /// visibility and size events skip persisting and notifying.
        /// </summary>
        private bool _ignoreVisibilityChanges;

        private DockingSettings _dockSettings;
        /// <summary>
        /// Created with no window and pointed at a real one by the dock-position handler.
        /// </summary>
        private WindowMotionSensor _windowMotionSensor;

        public override bool Visible
        {
            get { return _isVisible; }
            set
            {
                // Calls made while a sink is active, or before Load has built a pane, are dropped
                // and leave _isVisible unchanged.
                if(_customTaskPane == null || _ignoreVisibilityChanges)
                    return;

                // The sink marks this change as programmatic. The visible-state handler still
                // attaches or detaches content, but it neither persists settings nor calls
                // DoVisibilityChange.
                using (new VisibilitySink(this) { IsEnabled = true })
                {
                    switch (value)
                    {
                        case true:
                            // When content isn't attached, showing first makes sure the pane lives
                            // in the active window, which may rebuild it.
                            if (!_isAttachedToHost) EnsureCustomTaskPaneInCurrentWindow();

                            _customTaskPane.Visible = true;
                            break;
                        case false:
                            _customTaskPane.Visible = false;
                            break;
                    }
                    _isVisible = value;
                }
            }
        }

        public override bool ShouldBeVisible
        {
            get { return true; }
        }

        public override bool Docked
        {
            get
            {
                if (_customTaskPane == null)
                    return false;
                // Any non-floating position counts as docked, whether left or right.
                return _customTaskPane.DockPosition != Office.MsoCTPDockPosition.msoCTPDockPositionFloating;
            }
            set
            {
                if(_customTaskPane == null)
                    return;

                // Setting true always docks to the right; a left position comes only from
                // ApplySettings.
                _customTaskPane.DockPosition = value ? Office.MsoCTPDockPosition.msoCTPDockPositionRight : Office.MsoCTPDockPosition.msoCTPDockPositionFloating;
            }
        }

        public bool InScope
        {
            // True when the pane was created in the window the callback reports now.
            get { return _activeWindowHandle == _activeWindowDelegate(); }
            set
            {
                // Setting false is ignored. Setting true moves the pane only if the active window
                // has changed.
                if (!value)
                    return;

                // So it is about to get set true.
                //
                // Now first let's verify we were pointing to a bad Window first.
                var activeWindow = _activeWindowDelegate();
                if (activeWindow != _activeWindowHandle)
                    ReparentToCurrentWindow(activeWindow);
            }
        }

        public IntPtr ActiveWindowHandle
        {
            get { return _activeWindowHandle; }
        }

        /// <summary>
        /// No pane is created here; Load does that once settings exist.
        /// </summary>
        public CustomTaskPaneContainer(PanesControl panesControl, WindowCallback activeWindowDelegate, WindowCallback floatingwindowDelegate)
            : base(panesControl)
        {
            _activeWindowDelegate = activeWindowDelegate;
            _activeWindowHandle = IntPtr.Zero;

            _floatingWindowDelegate = floatingwindowDelegate;

            _customTaskPaneId = 0;
            _isAttachedToHost = false;
            _ignoreVisibilityChanges = false;

            _windowMotionSensor = new WindowMotionSensor(IntPtr.Zero);
            _windowMotionSensor.WindowMoved +=Sensor_OnMoved;
        }

        public override void Load()
        {
            // Create our settings.
            var maybeSettings = DockingSettings.FetchExisting(SettingsRegistryKey);
            // Saved settings take priority. Without them, defaults are built under the same key.
            _dockSettings = maybeSettings ?? new DockingSettings(SettingsRegistryKey);

            // Create the CustomTaskPanes.
            EnsureCustomTaskPaneInCurrentWindow();
        }

        public override void TakeFocus()
        {
            TPLogger.Debug("Unhandled TakeFocus");
        }

        /// <summary>
        /// Focus is not handled here, and HasFocus always reports true.
        /// </summary>
        public override bool HasFocus()
        {
            TPLogger.Debug("Unhandled HasFocus");
            return true;
        }

        public override void RevertToDefaults()
        {
            var visible = Visible;
            // Fresh defaults keep only the current visibility. AutoPersist is set false, and
            // Persist is called once after ApplySettings has run.
            _dockSettings = new DockingSettings(SettingsRegistryKey)
            {
                Visible = visible,
                AutoPersist = false
            };
            
            ApplySettings();

            _dockSettings.Persist();
        }

        public override void Dispose()
        {
            // Unsubscribes from the sensor before disposing it, then lets the base class dispose.
            if (_windowMotionSensor != null)
            {
                _windowMotionSensor.WindowMoved -= Sensor_OnMoved;
                _windowMotionSensor?.Dispose();
                _windowMotionSensor = null;
            }

            base.Dispose();
        }

        /// <summary>
        /// The pane ends up in whatever window the active-window callback reports, the same value
        /// the string overload passes in.
        /// </summary>
        public void ReparentToCurrentWindow(IntPtr windowHandle)
        {
            // Create a new CustomTaskPane in the propper window.
            EnsureCustomTaskPaneInCurrentWindow();
        }

        public override void ReparentToCurrentWindow(string newWindowTitle)
        {
            ReparentToCurrentWindow(_activeWindowDelegate());
        }

        /// <summary>
        /// A width in pixels ("412.5" rounds); the docked pane takes it at once.
        /// </summary>
        public override void SetDockedWidth(string width)
        {
            // Nothing is stored when no pane exists or the text does not parse with invariant
            // culture. With NumberStyles.Float, "1,5" fails while "1.5e2" gives 150.
            if (_customTaskPane == null || !double.TryParse(width, NumberStyles.Float, CultureInfo.InvariantCulture, out var dockedWidth))
                return;

            // Math.Round rounds halves to even, so "412.5" becomes 412 and "413.5" becomes 414. If
            // the pane is floating now, the stored width is applied later by ApplySettings.
            _dockSettings.DockedWidth = (int)Math.Round(dockedWidth);
            if (Docked)
                _customTaskPane.Width = _dockSettings.DockedWidth;
        }

        /// <summary>
        /// Keeps the pane of the active window; a pane of another window is removed and a new,
        /// hidden one made in the active window with the stored settings.
        /// </summary>
        private void EnsureCustomTaskPaneInCurrentWindow()
        {
            var activeWindow = _activeWindowDelegate();
            // With the same pane and the same window there is nothing to do, so repeated calls are
            // cheap.
            if (_customTaskPane != null && activeWindow == _activeWindowHandle)
                return;

            // The sink keeps deletion, creation and ApplySettings from persisting settings or
            // reporting visibility changes.
            using (new VisibilitySink(this) { IsEnabled = true })
            {
                RemoveCustomTaskPane();

                _customTaskPane = CustomTaskPaneHandler.CreateCustomTaskPane();
                // The content control is the WinformAxHost, which registered itself under this id
                // when it was constructed.
                _customTaskPaneId = ((IWinformAxHost)_customTaskPane.ContentControl).GetID();
                _activeWindowHandle = activeWindow;
                // A new pane starts as hidden for the container; content is attached only when it
                // becomes visible.
                _isVisible = false;

                _customTaskPane.VisibleStateChange += CustomTaskPane_OnVisibleStateChange;
                _customTaskPane.DockPositionStateChange += CustomTaskPane_OnDockPositionStateChange;
                ApplySettings();
            }
        }

        private void RemoveCustomTaskPane()
        {
            if (_customTaskPane == null)
                return;

            // Content must leave the host before Delete. DeRegister then disposes the host and
            // drops its id.
            DetachControlFromHost();
            _customTaskPane.VisibleStateChange -= CustomTaskPane_OnVisibleStateChange;
            _customTaskPane.DockPositionStateChange -= CustomTaskPane_OnDockPositionStateChange;
            _customTaskPane.Delete();
            WinformAxHostRegister.DeRegister(_customTaskPaneId);
            _customTaskPane = null;
        }

        private void AttachControlToHost(int id)
        {
            if (_isAttachedToHost)
            {
                return;
            }

            // Puts the shared PanesControl into the host and listens for its size changes, which
            // feed the stored float size or docked width.
            var host = WinformAxHostRegister.GetHost(id);
            host.AttachHostContent(PanesControl);
            host.SizeChanged += Host_SizeChanged;

            _isAttachedToHost = true;
        }

        private void DetachControlFromHost()
        {
            if (!_isAttachedToHost)
            {
                return;
            }

            // Looks the host up by the stored id, so this must run before DeRegister removes it.
            var host = WinformAxHostRegister.GetHost(_customTaskPaneId);
            host.SizeChanged -= Host_SizeChanged;
            host.DetachHostContent();

            _isAttachedToHost = false;
        }

        private void CustomTaskPane_OnVisibleStateChange(Office.CustomTaskPane customTaskPane)
        {
            // Events from a pane that has already been replaced are ignored.
            if (!ReferenceEquals(customTaskPane, _customTaskPane))
                return;
            try
            {
                // Just in case this really wasn't a thing.
                if (_isVisible == customTaskPane.Visible)
                    return;

                // Content is attached before the change is reported, so a shown pane already holds
                // PanesControl.
                if (!_isAttachedToHost && customTaskPane.Visible)
                    AttachControlToHost(_customTaskPaneId);

                if (!_ignoreVisibilityChanges)
                {
                    // Currently the logic is to only persist the Closed state of the CTP - this has been simplified to the assumption
                    // that opening the current CTP will always target the best location for the client that is possible.
                    if (!customTaskPane.Visible)
                        PersistSettings();

                    DoVisibilityChange(customTaskPane.Visible);
                }

                // Detaching comes after the notification, so the content is still in place while
                // the hide is handled.
                if (_isAttachedToHost && !customTaskPane.Visible)
                    DetachControlFromHost();

                _isVisible = customTaskPane.Visible;
            }
            catch (Exception exc)
            {
                // Errors are logged by message only; if one occurs before the last step,
                // _isVisible keeps its old value.
                TPLogger.Error(exc.Message);
            }
        }

        private void CustomTaskPane_OnDockPositionStateChange(Office.CustomTaskPane customTaskPane)
        {
            if (!ReferenceEquals(customTaskPane, _customTaskPane))
                return;
            try
            {
            // When docked, the sensor watches the window the pane was created in; when floating,
            // it watches the handle from the floating-window callback.
            var target = Docked ? _activeWindowHandle : _floatingWindowDelegate();
                _windowMotionSensor.ModifyHandle(target);
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc.Message);
            }
            
        }

        private void Sensor_OnMoved(object sender, EventArgs eventArgs)
        {
            try
            {
                // Moves are ignored while the pane is hidden.
                if (!_isVisible) return;
                PanesControl.AllPanes.CurrentPane.Pane.OnPaneTopContainerMoved();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex.Message);
            }
        }

        private void Host_SizeChanged(object sender, EventArgs args)
        {
            try
            {
                //Suppressing until we figure out how to fix positioning
                if (_ignoreVisibilityChanges) return;

                var host = WinformAxHostRegister.GetHost(_customTaskPaneId);

                // Only the current pane's host counts; size events from an earlier host are
                // ignored.
                if (host == null || sender != host)
                {
                    return;
                }

                // When floating, both width and height are recorded as FloatSize; when docked,
                // only the width is recorded.
                if (_customTaskPane.DockPosition == Office.MsoCTPDockPosition.msoCTPDockPositionFloating)
                {
                    _dockSettings.FloatSize = new Size(_customTaskPane.Width, _customTaskPane.Height);
                    return;
                }


                //This part is sketchy, has to do with Control.Width being contradictory in certain cases(negative value then changed positive etc..)
                _dockSettings.DockedWidth = _customTaskPane.Width;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex.Message);
            }
        }

        /// <summary>
        /// Passes through floating and then right-docked states, so each stored size is written in
        /// its own mode, and finally moves to the stored position. Example: with FloatSize 400x600,
        /// DockedWidth 300 and DockPos Left, the pane floats at 400x600, docks right at width 300,
        /// then docks left, and is shown again if it was visible.
        /// </summary>
        protected void ApplySettings()
        {
            // The sink is switched on only when the pane is visible, so IsEnabled also records
            // whether to show it again at the end.
            using var sink = new VisibilitySink(this);

            // We first must go to floating mode for the resize to actually work..
            if (_customTaskPane.Visible)
            {
                // Just going to keep it simple for now.
                sink.IsEnabled = true;
                _customTaskPane.Visible = false;
            }

            _customTaskPane.DockPosition = Office.MsoCTPDockPosition.msoCTPDockPositionFloating;
            _customTaskPane.Width = _dockSettings.FloatSize.Width;
            _customTaskPane.Height = _dockSettings.FloatSize.Height;

            // Now go to the proper docking mode.
            _customTaskPane.DockPosition = Office.MsoCTPDockPosition.msoCTPDockPositionRight;

            _customTaskPane.Width = _dockSettings.DockedWidth;

            // Get us into the proper mode.
            if (_dockSettings.DockPos != DockPosition.Floating)
            {
                if (_dockSettings.DockPos == DockPosition.Left)
                    _customTaskPane.DockPosition = Office.MsoCTPDockPosition.msoCTPDockPositionLeft;
                else
                    _customTaskPane.DockPosition = Office.MsoCTPDockPosition.msoCTPDockPositionRight;
            }
            else
            {
                _customTaskPane.DockPosition = Office.MsoCTPDockPosition.msoCTPDockPositionFloating;
            }

            // Now return back to visibility (if we were visible).
            if (sink.IsEnabled)
                _customTaskPane.Visible = true;
        }

        protected void PersistSettings()
        {
            // Every docked position other than left, including top or bottom, is saved as Right.
            if (_customTaskPane.DockPosition == Office.MsoCTPDockPosition.msoCTPDockPositionFloating)
                _dockSettings.DockPos
                = DockPosition.Floating;
            else
            {
                if (_customTaskPane.DockPosition == Office.MsoCTPDockPosition.msoCTPDockPositionLeft)
                    _dockSettings.DockPos
                    = DockPosition.Left;
                else
                    _dockSettings.DockPos
                    = DockPosition.Right;
            }

            _dockSettings.Persist();
        }

        /// <summary>
        /// Raises the container's _ignoreVisibilityChanges for as long as it is enabled and
        /// restores the earlier value when disabled or disposed. Nesting works: an outer sink saves
        /// false and sets true, and an inner one saves true. Disposing the inner sink leaves the
        /// flag true, and disposing the outer one returns it to false.
        /// </summary>
        public class VisibilitySink : IDisposable
        {
            private readonly CustomTaskPaneContainer _subjectContainer;
            private bool? _prevIgnoreVisibility;

            public bool IsEnabled
            {
                get { return _prevIgnoreVisibility != null; }
                set
                {
                    // Setting the current state again is a no-op, so only the first enable saves
                    // the earlier flag.
                    if (_prevIgnoreVisibility != null == value)
                        return;

                    if (value)
                    {
                        _prevIgnoreVisibility = _subjectContainer._ignoreVisibilityChanges;
                        _subjectContainer._ignoreVisibilityChanges = true;
                    }
                    else
                    {
                        _subjectContainer._ignoreVisibilityChanges = _prevIgnoreVisibility.Value;
                        _prevIgnoreVisibility = null;
                    }
                }
            }

            public VisibilitySink(CustomTaskPaneContainer subjectContainer)
            {
                _subjectContainer = subjectContainer;
            }


            public void Dispose()
            {
                // Disposing a sink that was never enabled changes nothing.
                IsEnabled = false;
            }
        }
    }
}
