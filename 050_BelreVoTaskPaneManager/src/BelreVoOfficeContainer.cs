/*
 * Hosts the panes in a Windows Forms window whose placement, docking and visibility are handed to
 * a DockingManager created in Load from the form the base class builds. Load must run before the
 * docking members are used: Docked, SetLocation, ReparentToCurrentWindow, RevertToDefaults and
 * SetDockedWidth call the manager directly, while Visible and ShouldBeVisible read false until it
 * exists. Showing or hiding also passes the state on to the pane list's IsVisible. Hot keys are
 * bound to the form's handle through a connector that Dispose releases.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.DockingContainer;
using BelreVo.TaskPane.Popout;
using System;
using BelreVo.TaskPane.Popout.Model;

namespace BelreVo.TaskPane.Manager
{
    public class BelreVoOfficeContainer : WinFormContainer, IHotKeyContainer
    {
        private IHotKeyConnector _hotKeys;
        protected DockingManager DockingManager { get; set; }

        internal BelreVoOfficeContainer(PanesControl panesControl) : base(panesControl) { }

        public override void Load()
        {
            // base.Load creates and assigns FormContainer, which the docking manager needs here.
            base.Load();
            DockingManager = DockingManagerFactory.NewDockManager(FormContainer);
        }

        public override void ReparentToCurrentWindow(string newWindowTitle)
        {
            DockingManager.ReparentContainerToCurrentWindow(newWindowTitle);
        }

        public override bool Visible
        {
            get
            {
                return DockingManager != null && DockingManager.Visible;
            }

            // Visibility goes to the docking manager and also to the pane list, which clears its
            // selection when hidden and restores it when shown; each is set only when it differs.
            set
            {
                if (DockingManager != null && DockingManager.Visible != value)
                {
                    DockingManager.Visible = value;
                }

                if (PanesControl != null && PanesControl.AllPanes != null && PanesControl.AllPanes.IsVisible != value)
                {
                    PanesControl.AllPanes.IsVisible = value;
                }
            }
        }

        public override bool ShouldBeVisible
        {
            get
            {
                return DockingManager != null && DockingManager.ShouldBeVisible;
            }
        }

        public override bool Docked
        {
            get
            {
                return DockingManager.DockPos != DockPosition.Undocked;
            }
            set
            {
                if (value)
                {
                    DockingManager.Dock();
                }
                else
                {
                    // Undocking sets the position directly, while docking goes through Dock()
                    // rather than a position value.
                    DockingManager.DockPos = DockPosition.Undocked;
                }
            }
        }

        public void SetLocation(System.Drawing.Point newScreenCoordinates)
        {
            // Only an undocked window is moved; when docked, the call has no effect.
            if (DockingManager.DockPos == DockPosition.Undocked)
            {
                DockingManager.SetLocation(newScreenCoordinates);
            }
        }

        #region Hot keys

        public void ConnectHotKeys()
        {
            ConnectHotKeys(FormContainer.Handle);
        }

        private void ConnectHotKeys(IntPtr winformHWnd)
        {
            try
            {
                // A failure here is logged rather than thrown, so the container still works
                // without hot keys.
                _hotKeys = Globals.NewHotKeyConnector(AppDependentObjectFactory.AppHandle);
                _hotKeys.FormHWnd = winformHWnd;
            }
            catch (Exception e)
            {
                TPLogger.Error("HotKey connector initialization failed.", e);
            }
        }

        #endregion

        public override void RevertToDefaults()
        {
            DockingManager.RevertToDefaults();
        }

        public override void SetDockedWidth(string width)
        {
            DockingManager.SetDockedWidth(width);
        }
        /// <summary>
        /// The manager is shut down before the base class disposes the form; any exception is
        /// logged and not rethrown.
        /// </summary>
        public override void Dispose()
        {
            try
            {
                if (DockingManager != null)
                {
                    DockingManager.Shutdown();
                    DockingManager = null;
                }

                if (_hotKeys != null)
                {
                    _hotKeys.Dispose();
                    _hotKeys = null;
                }

                base.Dispose();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
    }
}
