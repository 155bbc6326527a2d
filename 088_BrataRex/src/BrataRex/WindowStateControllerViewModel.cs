/*
 * View model that drives one Window's state for bound chrome buttons. It exposes minimize,
 * maximize, restore and close commands that set WindowState or call Close. It keeps
 * IsTargetWindowMaximized in step through the window's StateChanged event. Property setters raise
 * PropertyChanged on every assignment, even when the value is unchanged.
 */
using DMUtilities;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;

namespace BrataRex
{
    public class WindowStateControllerViewModel : INotifyPropertyChanged
    {
        public WindowStateControllerViewModel(Window window)
        {
            CloseWindowCommand = new RelayCommand(_ => CloseWindow());
            
            _parentWindow = window;
            // Seeds the flag from the current state, as StateChanged only reports later changes.
            IsTargetWindowMaximized = _parentWindow.WindowState == WindowState.Maximized;

            _parentWindow.StateChanged += WindowOnStateChanged;
        }

        private Window _parentWindow { get; }

        public bool IsTargetWindowMaximized
        {
            get => _isTargetWindowMaximized;

            set
            {
                _isTargetWindowMaximized = value;
                OnPropertyChanged();
            }
        }

        public bool ShowMinimizeMaximize
        {
            get => _showMinimizeMaximize;
            set
            {
                _showMinimizeMaximize = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Each get of these three builds a new RelayCommand; CloseWindowCommand is built once in
        /// the constructor.
        /// </summary>
        public ICommand MinimizeWindowCommand => new RelayCommand(_ => MinimizeWindow());

        public ICommand MaximizeWindowCommand => new RelayCommand(_ => MaximizeWindow());

        public ICommand RestoreWindowCommand => new RelayCommand(_ => RestoreWindow());

        public ICommand CloseWindowCommand { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Re-affirm that a window is maximized
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void WindowOnStateChanged(object sender, EventArgs eventArgs)
        {
            IsTargetWindowMaximized = _parentWindow.WindowState == WindowState.Maximized;
        }

        private void CloseWindow()
        {
            _parentWindow.Close();
        }

        private void RestoreWindow()
        {
            _parentWindow.WindowState = WindowState.Normal;
        }

        private void MaximizeWindow()
        {
            _parentWindow.WindowState = WindowState.Maximized;
        }

        private void MinimizeWindow()
        {
            _parentWindow.WindowState = WindowState.Minimized;
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so setters pass nothing.
        /// </summary>
        private void OnPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #region private field(s)

        private bool _isTargetWindowMaximized;

        private bool _showMinimizeMaximize = true;

        #endregion
    }
}
