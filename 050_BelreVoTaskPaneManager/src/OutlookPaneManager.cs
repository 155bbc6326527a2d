/*
 * Runs the Outlook sidebar. It supplies an Outlook pane loader, a custom task pane container that
 * finds the active and floating Outlook windows, and a set of named actions that take a context
 * snapshot and then bring the pane forward. Visibility changes feed two helpers. The relocator
 * records windows where the pane was shown and, after a hide, may call DoShowInWindow to show it
 * again in another live window. The window tracker raises closure events that hide the pane when
 * the container's active window disappears. Dispose unhooks these handlers before the base cleanup
 * runs.
 */
using System;
using System.Collections.Generic;
using System.Windows.Threading;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Lib.Outlook;
using BelreVo.TaskPane.Manager.Containers;
using BelreVo.TaskPane.Manager.Controls;
using BelreVo.TaskPane.Panes.OutlookMain;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Manager
{
    public class OutlookPaneManager : PaneManager
    {
        private readonly OutlookPaneRelocator _paneRelocator;
        private OutlookWindowTracker _windowTracker;

        /// <summary>
        /// Reads the page ID from the current pane. Any exception, such as a null container or
        /// current pane, or a current pane that is not an OutlookMainControl, falls back to the
        /// fixed value below.
        /// </summary>
        public int OAPageID
        {
            get
            {
                try
                {
                    return ((OutlookMainControl)Container.PanesControl.AllPanes.CurrentPane.Pane).OAPageID;
                }
                catch
                {
                    return 17466;
                }
            }
        }

        /// <summary>
        /// Hot keys are not loaded here, and the language comes from the Outlook settings. The
        /// relocator gets the container through a lambda, so each check reads the Container in
        /// place at that moment rather than the one (possibly null) at construction time.
        /// </summary>
        internal OutlookPaneManager(bool suppressLoadOnInit) : base(suppressLoadOnInit, OutlookSidebarSettings.Language, false)
        {
            _paneRelocator = new OutlookPaneRelocator(() => this.Container, DoShowInWindow);
            _windowTracker = new OutlookWindowTracker();
            _windowTracker.ClosureDetected += WindowTrackerClosureDetected;
            FuelService.ConnectionMonitor.AddEventHandlerAndFire(this.OnConnectionStatusChanged);
        }

        #region overrides and virtuals

        /// <summary>
        /// When the connection drops, a startup timed event still in progress is skipped. Errors
        /// are logged, so they never reach whoever raised the connection event.
        /// </summary>
        private void OnConnectionStatusChanged(object sender, FuelService.ConnectionStatusChangedEventArgs args)
        {
            try
            {
                if (args.IsConnected == false)
                {
                    TimedEvents.SkipRunningStartupEvent();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override PaneLoaderBase GetPaneLoader()
        {
            return new OutlookPaneLoader();
        }

        protected override ContainerBase GetTopLevelContainer(PanesControl panesControl)
        {
            // Both delegates turn a missing window into IntPtr.Zero, so the container always
            // receives a handle value and never null. The first looks up the active window, the
            // second the floating window.
            return new CustomTaskPaneContainer(
                panesControl,
                () =>
                {
                    OutlookWindowRef window = OutlookWindowDetector.GetActiveWindow(WantedComponent.ExifClient, WantedSubComponent.All);
                    if (window == null)
                    {
                        return IntPtr.Zero;
                    }
                    else
                    {
                        return window.Handle;
                    }
                },
                () =>
                {
                    OutlookWindowRef window = OutlookWindowDetector.GetFloatingWindow();
                    if (window == null)
                    {
                        return IntPtr.Zero;
                    }
                    else
                    {
                        return window.Handle;
                    }
                }
                );
        }

        protected override PanesControl GetPanesControl(PaneLoaderBase loader)
        {
            // Unlike the header mode used by the other managers, the header is hidden whenever
            // only one pane is loaded.
            return new PanesControl(loader, AllPanesViewModel.HeaderMode.HideForSinglePane);
        }

        protected override ModalDialog GetSettingsWindow()
        {
            return new OutlookSidebarSettingsDialog();
        }

        #endregion

        protected override List<ActionIDCaller> GetActionIDCallers()
        {
            // Every action except AppointmentSnapshot loads the panes, is timed, and runs
            // InitializeTab with the service initializer. AppointmentSnapshot does none of these.
            // ShowAndAction, AppointmentSnapshot and ProcessLink receive a string argument.
            return new List<ActionIDCaller>
            {
                new ActionIDCaller("ShowInCurrentWindow", ShowInCurrentWindow, LoadFlag.Load, TimeFlag.Time, () => InitializeTab(FuelService.ServiceManager.InitializeService)),
                new StringArgActionIDCaller("ShowAndAction", ShowAndAction, LoadFlag.Load, TimeFlag.Time, () => InitializeTab(FuelService.ServiceManager.InitializeService)),
                new StringArgActionIDCaller("AppointmentSnapshot", AppointmentSnapshotEvent, LoadFlag.DoNotLoad, TimeFlag.DoNotTime),
                new ActionIDCaller("AnalyzeTextOfSelection", AnalyzeTextOfSelection, LoadFlag.Load, TimeFlag.Time, () => InitializeTab(FuelService.ServiceManager.InitializeService)),
                new ActionIDCaller("CreateNoteFromSelection", CreateNoteFromSelection, LoadFlag.Load, TimeFlag.Time, () => InitializeTab(FuelService.ServiceManager.InitializeService)),
                new ActionIDCaller("LaunchEventCalendarInterface", LaunchEventCalendarInterface, LoadFlag.Load, TimeFlag.Time, () => InitializeTab(FuelService.ServiceManager.InitializeService)),
                new StringArgActionIDCaller("ProcessLink", ProcessLink, LoadFlag.Load, TimeFlag.Time, () => InitializeTab(FuelService.ServiceManager.InitializeService)),
            };
        }

        protected override string DefaultTabId => Globals.Constants.TabIdOutlookMain;

        /// <summary>
        /// Called by the relocator with the handle of a surviving window. That window is brought to
        /// the foreground before the pane is shown. Nothing happens while Globals.IgnoreBounceBack
        /// is set.
        /// </summary>
        private void DoShowInWindow(IntPtr handle)
        {
            if (Globals.IgnoreBounceBack)
                return;

            WinApi.SetForegroundWindow(handle);
            ShowInCurrentWindow();
        }

        protected void ShowInCurrentWindow()
        {
            // Scoping the pane to a window works only with CustomTaskPaneContainer; any other
            // container logs and returns.
            if(!(Container is CustomTaskPaneContainer container))
            {
                TPLogger.Error("ShowInCurrentWindow not supported.");
                return;
            }
            
            // Out of scope or with no selected pane, the pane is cycled. It is hidden if shown,
            // the scope is set, a snapshot is taken, and then it is shown again: through
            // ToggleVisibility if it started hidden, or by setting Visible back to true otherwise.
            // In scope with a selected pane, the call just toggles, so a second call hides the
            // pane.
            if (!container.InScope || String.IsNullOrEmpty(container.SelectedPaneId))
            {
                bool wasOut = !Visible;
                if(!wasOut)
                {
                    Visible = false;
                }
                container.InScope = true;
                Globals.OutlookApplication?.TakeContextSnapshot("ShowInCurrentWindow");
                if(wasOut)
                {
                    ToggleVisibility();
                }
                else
                {
                    Visible = true;
                }
                return;
            }
            ToggleVisibility();
        }

        private void ShowAndAction(string actionType)
        {
            SidebarOutlookApplication outlook = Globals.OutlookApplication;
            if (outlook == null)
            {
                TPLogger.Error("Outlook application not present.");
                return;
            }

            // The snapshot carries the action type as its second argument, before the pane is
            // brought forward.
            outlook.TakeContextSnapshot("ShowAndAction", actionType);
            BringContainerToTheFore();
        }

        /// <summary>
        /// Needs both a present Outlook application and a non-empty parameter string. If either is
        /// missing, the call is logged and dropped.
        /// </summary>
        private void AppointmentSnapshotEvent(string eventParams)
        {
            SidebarOutlookApplication outlook = Globals.OutlookApplication;
            if (outlook == null)
            {
                TPLogger.Error("Can't process appointment snapshot event, Outlook application is not present.");
                return;
            }

            if (String.IsNullOrEmpty(eventParams))
            {
                TPLogger.Error("Can't process appointment snapshot event if no params provided.");
                return;
            }

            outlook.OnAppointmentSnapshotEvent(eventParams);
        }

        /// <summary>
        /// Order matters. On show, the window is pushed onto the relocator stack and registered
        /// with the tracker before the base handler runs. On hide, the base handler runs first and
        /// the relocator is told afterwards, which may queue a bounce-back check at idle priority.
        /// </summary>
        protected override void OnVisibilityChanged(VisibilityChangedEventArgs e)
        {
            try
            {
                if (e.Visible == false)
                {
                    TimedEvents.SkipRunningStartupEvent();
                }
                
                OutlookWindowRef window = OutlookWindowDetector.GetActiveWindow(WantedComponent.ExifClient, WantedSubComponent.All);
                if (window != null && e.Visible)
                {
                    _paneRelocator.VisibilityChange(window.Handle, true);
                    _windowTracker.Register(window.Handle);
                }

                base.OnVisibilityChanged(e);

                if (window != null && !e.Visible)
                {
                    _paneRelocator.VisibilityChange(window.Handle, false);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// A minimized main window is restored first, because foreground and focus calls alone
        /// leave it iconic. The only caller, ProcessLink, checks OutlookApplication for null before
        /// calling this.
        /// </summary>
        private void BringOutlookToTheFore()
        {
            IntPtr windowHandle = Globals.OutlookApplication.Hwnd;
            if (WinApi.IsIconic(windowHandle))
            {
                WinApi.ShowWindow(windowHandle, WinApi.ShowWindowCmd.SW_RESTORE);
            }

            WinApi.SetForegroundWindow(windowHandle);
            WinApi.SetFocus(windowHandle);
        }

        /// <summary>
        /// A hidden pane is simply toggled into view. A visible pane whose container is out of
        /// scope is hidden, scoped and shown again, which reopens it in the current window. A
        /// visible, in-scope pane or a non-custom container is left alone.
        /// </summary>
        private void BringContainerToTheFore()
        {
            if (!Visible)
            {
                ToggleVisibility();
                return;
            }

            if ((Container is CustomTaskPaneContainer customContainer) && (customContainer.InScope == false))
            {
                Visible = false;
                customContainer.InScope = true;
                Visible = true;
            }
        }

        /// <summary>
        /// Same pattern as the other snapshot actions: the snapshot is labelled with the action
        /// name, then the pane is brought forward.
        /// </summary>
        private void AnalyzeTextOfSelection()
        {
            SidebarOutlookApplication outlook = Globals.OutlookApplication;
            if (outlook == null)
            {
                TPLogger.Error("Outlook application not present.");
                return;
            }

            outlook.TakeContextSnapshot("AnalyzeTextOfSelection");
            BringContainerToTheFore();
        }

        /// <summary>
        /// Unlike the other actions, this one also brings the main Outlook window forward, before
        /// the pane. The URL travels with the snapshot.
        /// </summary>
        private void ProcessLink(string url)
        {
            SidebarOutlookApplication outlook = Globals.OutlookApplication;
            if (outlook == null)
            {
                TPLogger.Error("Outlook application not present.");
                return;
            }

            outlook.TakeContextSnapshot("ProcessLink", url);
            BringOutlookToTheFore();
            BringContainerToTheFore();
        }

        private void LaunchEventCalendarInterface()
        {
            SidebarOutlookApplication outlook = Globals.OutlookApplication;
            if (outlook == null)
            {
                TPLogger.Error("Outlook application not present.");
                return;
            }

            outlook.TakeContextSnapshot("LaunchEventCalendarInterface");
            BringContainerToTheFore();
        }

        private void CreateNoteFromSelection()
        {
            SidebarOutlookApplication outlook = Globals.OutlookApplication;
            if (outlook == null)
            {
                TPLogger.Error("Outlook application not present.");
                return;
            }

            outlook.TakeContextSnapshot("CreateNoteFromSelection");
            BringContainerToTheFore();
        }

        /// <summary>
        /// Closures of windows other than the container's active window are ignored. The hide is
        /// queued at idle priority and re-checks IsDisposed and Visible when it runs, because
        /// either may have changed by then.
        /// </summary>
        private void WindowTrackerClosureDetected(object sender, OutlookWindowTracker.ClosureEventArgs eventArgs)
        {
            if (!(Container is CustomTaskPaneContainer container))
                return;

            if (eventArgs.Handle != container.ActiveWindowHandle)
                return;

            SidebarUtilities.InvokeOnDispatcher(() =>
            {
                if (!IsDisposed && Visible)
                    Visible = false;
            }, DispatcherPriority.ApplicationIdle);
        }

        #region IDisposable

        /// <summary>
        /// The tracker is set to null after its handler is removed, so a repeated Dispose skips
        /// that step. The connection handler is removed next, and the base cleanup runs last.
        /// </summary>
        public override void Dispose()
        {
            if (_windowTracker != null)
            {
                _windowTracker.ClosureDetected -= WindowTrackerClosureDetected;
                _windowTracker = null;
            }

            FuelService.ConnectionMonitor.ConnectionStatusChanged -= this.OnConnectionStatusChanged;
            base.Dispose();
        }

        #endregion
    }
}
