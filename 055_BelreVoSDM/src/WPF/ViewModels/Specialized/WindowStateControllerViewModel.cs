/*
 * Connects a bound window to commands for minimizing, maximizing, restoring and closing, and keeps
 * IsTargetWindowMaximized in step with the window's state. When the parent view model is bound to
 * the UI, the window is stored and its StateChanged and Closing events are subscribed. Its last
 * state is then restored from a current-user registry value, and on closing it is saved back to
 * the same value. The commands act on the stored window, so they rely on binding having supplied
 * one.
 */
using System;
using System.Windows;
using System.Windows.Input;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using Logger = EvtaTra.Utilities.Logger;

namespace BelreVo.SDM.WPF.ViewModels.Specialized
{
    public class WindowStateControllerViewModel : SdmViewModelBase
    {
        /// <summary>
        /// Name of the registry value under which the window state is saved and restored.
        /// </summary>
        public const string SdmLastWindowStateRegValue = "LastWindowState";

        private IWindowAbstraction Window { get; set; }


        private bool _isTargetWindowMaximized;
        public bool IsTargetWindowMaximized
        {
            get => _isTargetWindowMaximized;
            set
            {
                _isTargetWindowMaximized = value;
                OnPropertyChanged("IsTargetWindowMaximized");
            }
        }

        public ICommand MinimizeWindowCommand => new RelayCommand(MinimizeWindow);
        public ICommand MaximizeWindowCommand => new RelayCommand(MaximizeWindow);
        public ICommand RestoreWindowCommand => new RelayCommand(RestoreWindow);

        public ICommand CloseWindowCommand => new RelayCommand(CloseWindow);

        public WindowStateControllerViewModel(SdmWindowViewModel sdmWindowViewModel) : base(sdmWindowViewModel)
        {
        }

        /// <summary>
        /// If no window is given, the error is logged, no events are hooked and no state is
        /// restored.
        /// </summary>
        protected override void SdmWindowViewModelOnBoundToUI(SdmWindowViewModel sdmWindowViewModel, IWindowAbstraction parameter)
        {
            base.SdmWindowViewModelOnBoundToUI(sdmWindowViewModel, parameter);
            Window = parameter;
            if (Window == null)
            {
                Logger.LogError("Failed to obtain the window corresponding to the master view model.");
                return;
            }

            // Set before hooking StateChanged, so the initial state is reflected even if the
            // window never changes state.
            IsTargetWindowMaximized = Window.WindowState == WindowState.Maximized;
            Window.StateChanged += WindowOnStateChanged;
            Window.Closing += WindowOnClosing;

            WindowStateParameter.RestoreFromRegistry("HKEY_CURRENT_USER\\SOFTWARE\\BelreVo\\RalroMex\\SourceDocumentManager", SdmLastWindowStateRegValue, parameter);
        }

        private void WindowOnClosing(object sender, EventArgs eventArgs)
        {
            WindowStateParameter.SaveToRegistry("HKEY_CURRENT_USER\\SOFTWARE\\BelreVo\\RalroMex\\SourceDocumentManager", SdmLastWindowStateRegValue, Window);
        }

        private void WindowOnStateChanged(object sender, EventArgs eventArgs)
        {
            IsTargetWindowMaximized = Window.WindowState == WindowState.Maximized;
        }


        private void CloseWindow(object o)
        {
            Window.Close();
        }
        private void RestoreWindow(object o)
        {
            Window.WindowState = WindowState.Normal;
        }

        private void MaximizeWindow(object o)
        {
            Window.WindowState = WindowState.Maximized;
        }

        private void MinimizeWindow(object o)
        {
            Window.WindowState = WindowState.Minimized;
        }

        private void ToggleWindowState(object o)
        {
            Window.ToggleWindowState();
        }

    }
}
