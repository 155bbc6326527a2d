/*
 * A WPF window hosting the typeahead browser control, with AutocompleteViewModel as its data
 * context. Launch shows it modally over the given window handle at a screen position and returns
 * the input the page stored, or null. When the browser closes, the window closes; when the window
 * closes, the view model is disposed. Its events and ready state forward to the view model.
 */
using BelreVo.Platform.Browser;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OfficeBrowserControlWrapper;
using System;
using System.Windows;
using System.Windows.Input;

namespace BelreVo.BralaFen.CoiHook
{
    public partial class AutocompleteWindow : Window
    {
        private readonly AutocompleteViewModel _autocompleteViewModel;
        private readonly BrowserControl _browserControl;
        private CellRefPickerLaunchProperties _cellRefPickerLaunchProperties;

        public bool IsReadyToLaunch => _autocompleteViewModel.IsReadyToLaunch;
        public bool CellRefPickerWasLaunched => _autocompleteViewModel.CellRefPickerWasLaunched;

        public event EventHandler<int> WebAppLoadFailed
        {
            add { _autocompleteViewModel.WebAppLoadFailed += value; }
            remove { _autocompleteViewModel.WebAppLoadFailed -= value; }
        }

        public event EventHandler WebAppLoadCancelled
        {
            add { _autocompleteViewModel.WebAppLoadCancelled += value; }
            remove { _autocompleteViewModel.WebAppLoadCancelled -= value; }
        }

        /// <summary>
        /// Swallows the exception that the view model rethrows, logging it so the caller continues.
        /// </summary>
        public void SetFormulaMode(FormulaMode formulaMode)
        {
            try
            {
                _autocompleteViewModel.SendFormulaModeToJS(formulaMode);
            }
            catch (Exception e)
            {
                Log.Error("An exception was thrown setting formula mode", e);
            }
        }

        /// <summary>
        /// Builds a new BrowserControl, wrapped with Constants.BrowserState.
        /// </summary>
        public AutocompleteWindow(ExcelApplication excel)
            : this(new OfficeBrowserControlWrapper(new BrowserControl(), Constants.BrowserState), excel)
        {
        }

        internal AutocompleteWindow(IOfficeBrowserControlWrapper browserControlWrapper, ExcelApplication excel)
        {
            InitializeComponent();
            
            // Once loaded, moves keyboard focus forward from the window to its next focusable
            // element.
            Loaded += (sender, e) => { MoveFocus(new TraversalRequest(FocusNavigationDirection.Next)); };

            // The control is added to the dock panel with a one-unit margin, and its Closed event
            // closes this window.
            _browserControl = browserControlWrapper.UserControl;
            _browserControl.Margin = new Thickness(1);
            _browserControl.Closed += BrowserClosedHandler;
            dockPanelForBrowser.Children.Add(_browserControl);

            // The view model gets the same wrapper, so its callbacks are registered on this
            // browser.
            _autocompleteViewModel = new AutocompleteViewModel(browserControlWrapper, excel);
            DataContext = _autocompleteViewModel;
        }

        public void SetCellRefPickerLaunchProperties(CellRefPickerLaunchProperties cellRefPickerLaunchProperties)
        {
            _cellRefPickerLaunchProperties = cellRefPickerLaunchProperties;
            _autocompleteViewModel.SetCellRefPickerLaunchProperties(_cellRefPickerLaunchProperties);
        }
        
        public void LoadUrlIfRequired(bool isThisOnStartup)
        {
            _autocompleteViewModel.LoadUrlIfRequired(isThisOnStartup);
        }

        /// <summary>
        /// Input is reset first, so an earlier launch's value cannot be returned. The owner is set
        /// only while ShowDialog blocks and is cleared after it returns. The result is null when
        /// the page stored nothing.
        /// </summary>
        public UserInput Launch(IntPtr hwnd, System.Drawing.Point position)
        {
            _autocompleteViewModel.ResetUserInput();
            WinApi.SetWindowOwner(this, hwnd);

            Top = position.Y;
            Left = position.X;

            ShowDialog();
            WinApi.SetWindowOwner(this, IntPtr.Zero);
            return _autocompleteViewModel.InputFromUser;
        }

        /// <summary>
        /// Detaches itself before closing the window.
        /// </summary>
        private void BrowserClosedHandler(object sender, EventArgs eventArgs)
        {
            _browserControl.Closed -= BrowserClosedHandler;
            Close();
        }

        /// <summary>
        /// An exception from Dispose is logged, not rethrown.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            try
            {
                _autocompleteViewModel.Dispose();
            }
            catch (Exception exc)
            {
                Log.Error("Exception caught while handling the closed event on AutocompleteWindow.", exc);
            }
        }
    }
}
