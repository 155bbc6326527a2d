/*
 * Exposes sidebar actions as WPF ICommand properties that are created lazily, each one wrapping a
 * method that does its work inside a try/catch and logs any exception through TPLogger, so a
 * failing action does not reach the UI. Most of these methods pass a string action ID to
 * ManagerAction, which gets the shared pane manager from PaneManagerFactory and hands it the ID.
 * The others focus the Office window, open the online assistant page chosen by host application,
 * or open the database order dialog when a URL is configured.
 */
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using System;
using System.Windows.Input;

namespace BelreVo.TaskPane.Manager
{
    public static class CoreView
    {
        /// <summary>
        /// The command is built on first read and then reused from the backing field. Unlike the
        /// other commands, it passes its command parameter to the manager along with the action ID.
        /// </summary>
        public static ICommand ToggleAllowDragAndDropTabsCommand => _toggleAllowDragAndDropTabs ?? (_toggleAllowDragAndDropTabs = new RelayCommand(ToggleAllowDragAndDropTabs));
        public static void ToggleAllowDragAndDropTabs(object param)
        {
            try
            {
                ManagerAction("ToggleAllowDragAndDropTabs", param);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _toggleAllowDragAndDropTabs;

        /// <summary>
        /// The lambda discards the command parameter, and so does every command below.
        /// </summary>
        public static ICommand RestoreDefaultTabsCommand => _restoreDefaultTabsCommand ?? (_restoreDefaultTabsCommand = new RelayCommand((param) =>
            {
                RestoreDefaultTabsVisibility();
            }));
        public static void RestoreDefaultTabsVisibility()
        {
            try
            {
                // Sends "RevertToDefaultsTabs", which is a different ID from the
                // "RevertToDefaults" used for size and position.
                ManagerAction("RevertToDefaultsTabs");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _restoreDefaultTabsCommand;

        public static ICommand SetFocusToAppCommand => _setFocusToApp ?? (_setFocusToApp = new RelayCommand((param) =>
            {
                SetFocusToApp();
            }));
        public static void SetFocusToApp()
        {
            try
            {
                // Calls AppDependentObjectFactory directly instead of going through ManagerAction,
                // so the pane manager is neither fetched nor created here.
                AppDependentObjectFactory.SetFocusOnOffice();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _setFocusToApp;

        public static ICommand ActivateDetailCommand => _activateDetail ?? (_activateDetail = new RelayCommand((param) =>
            {
                ActivateDetail();
            }));
        public static void ActivateDetail()
        {
            try
            {
                ManagerAction("ShowDetailTab");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _activateDetail;

        public static ICommand HideSidebarCommand => _hideSidebar ?? (_hideSidebar = new RelayCommand((param) =>
            {
                HideSidebar();
            }));
        public static void HideSidebar()
        {
            try
            {
                // Sends the same toggle ID whatever the sidebar's current state is.
                ManagerAction("ToggleVisibility");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _hideSidebar;

        public static ICommand ToggleTroubleshootingTabCommand => _toggleTroubleshootingTab ?? (_toggleTroubleshootingTab = new RelayCommand((param) =>
            {
                ToggleTroubleshootingTab();
            }));
        public static void ToggleTroubleshootingTab()
        {
            try
            {
                // The ID is passed exactly as written, spaces included.
                ManagerAction("Toggle Help Tab");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _toggleTroubleshootingTab;

        public static ICommand RestoreDefaultSizeAndPositionCommand => _restoreDefaultSizeAndPosition ?? (_restoreDefaultSizeAndPosition = new RelayCommand((param) =>
            {
                RestoreDefaultSizeAndPosition();
            }));
        public static void RestoreDefaultSizeAndPosition()
        {
            try
            {
                ManagerAction("RevertToDefaults");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _restoreDefaultSizeAndPosition;

        public static ICommand ManageHotkeysCommand => _manageHotkeys ?? (_manageHotkeys = new RelayCommand((param) =>
        {
            ManageHotkeys();
        }));
        public static void ManageHotkeys()
        {
            try
            {
                ManagerAction("ManageHotkeys");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _manageHotkeys;

        public static ICommand ShowSidebarSettingsDialogCommand => _showSidebarSettingsDialog ?? (_showSidebarSettingsDialog = new RelayCommand((param) =>
            {
                ShowSidebarSettingsDialog();
            }));
        public static void ShowSidebarSettingsDialog()
        {
            try
            {
                ManagerAction("SidebarSettings");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _showSidebarSettingsDialog;

        public static ICommand ShowOnlineAssistantCommand => _showOnlineAssistant ?? (_showOnlineAssistant = new RelayCommand((param) =>
            {
                ShowOnlineAssistant();
            }));
        public static void ShowOnlineAssistant()
        {
            try
            {
                int pageId;
                // Chooses the page ID by matching the exact host name string. For example, a host
                // named "Microsoft Word" gives 20647, and any name not listed, Excel included,
                // falls through to 16664.
                switch (Globals.OfficeAppInfo.Name)
                {
                    case "Outlook":
                        // For Outlook the ID comes from the manager's OAPageID, and 17466 is used
                        // when the ?. chain gives null. Because this goes through the factory, it
                        // may create the manager on first use.
                        pageId = ((OutlookPaneManager)PaneManagerFactory.GetTaskPaneManager())?.OAPageID ?? 17466;
                        break;
                    case "Microsoft PowerPoint":
                        pageId = 17544;
                        break;
                    case "Microsoft Word":
                        pageId = 20647;
                        break;
                    default:
                        pageId = 16664; //Help online assistant page for Excel and unknown
                        break;
                }
                OnlineAssistantHelper.LaunchOnlineAssistant(pageId);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _showOnlineAssistant;

        public static ICommand ShowDbOrderDialogCommand => _showDbOrderDialog ?? (_showDbOrderDialog = new RelayCommand((param) =>
                        {
                            ShowDbOrderDialog();
                        }));
        /// <summary>
        /// Private, so it can only be reached through ShowDbOrderDialogCommand.
        /// </summary>
        private static void ShowDbOrderDialog()
        {
            try
            {
                // A null or empty URL opens no dialog and logs nothing. A null CurrentServiceInfo
                // throws, and the catch below logs it.
                if (!String.IsNullOrEmpty(ServiceManager.CurrentServiceInfo.DatabaseOrderDialogUrl))
                {
                    HtmlDialogHelper.LaunchHtmlDialog(ServiceManager.CurrentServiceInfo.DatabaseOrderDialogUrl);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        private static RelayCommand _showDbOrderDialog;

        /// <summary>
        /// Has no try/catch of its own, so a NotSupportedException from the factory on an
        /// unsupported host goes to the caller; within this class every caller is one of the
        /// logging wrappers. Each call fetches the manager again, which creates it on first use
        /// with suppressLoadOnInit set to false.
        /// </summary>
        public static void ManagerAction(string actionId, object param = null)
        {
            TPLogger.Debug("Sending actionID to manager: " + actionId);
            var manager = PaneManagerFactory.GetTaskPaneManager();
            // If no manager comes back, the null-conditional call skips the action instead of
            // throwing.
            manager?.ProcessActionID(actionId, param);
        }
    }
}
