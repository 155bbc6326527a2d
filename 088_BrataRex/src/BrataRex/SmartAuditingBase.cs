/*
 * Provides the abstract base for a window that shows traced cells in a grid. Derived classes
 * supply the OK, Cancel, Edit, Settings, double-click and cell-edit actions, and this class wires
 * them to commands, to toolbar button models and to the window close command. Both Show and
 * ShowDialog open it non-blocking modal, and the host application's interactive mode is switched
 * off and back on through the parent-window overrides. An edit request made while Alt is held is
 * put off until Alt is released. A nested manager finds the grid once the window is loaded and
 * changes Tab and Shift+Tab so keyboard focus enters, crosses and leaves the grid by tab-stop
 * cells.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Markup;
using BrataRex.DynamicControlBar;
using EvtaTra.Models;
using EvtaTra.UIControls.VBCompatibleControls;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;
using DMUtilities;
using Control = System.Windows.Controls.Control;
using Logger = EvtaTra.Utilities.Logger;
using DataGridCell = System.Windows.Controls.DataGridCell;
using DataGridRow = System.Windows.Controls.DataGridRow;
using TextBlock = System.Windows.Controls.TextBlock;
using UIExtensions = global::UIExtensions;

namespace BrataRex
{
    public abstract class SmartAuditingBase : CustomChromeWindow
    {
        /// <summary>
        /// Set while an Alt-held edit is waiting for the Alt key-up. It keeps ButtonEditKeyUp from
        /// being subscribed more than once, and only an Alt key-up that runs the edit clears it.
        /// </summary>
        private bool _isAltKeyDownRepeating;
        private readonly TabNavigationManager _tabNavigationManager;

        /// <summary>
        /// WPF controls don't allow the native overload of DataGrid.MouseDoubleCLick
        /// so we must override an input binding and pass the signal to VB via an abstract method.
        /// </summary>
        protected abstract void QAdatagridTracedCells_MouseDoubleClick();
        protected abstract void QAbtnOK_Click();
        protected abstract void QAbtnCancel_Click();
        protected abstract void QAbtnEdit_Click();
        protected abstract void QAbtnSettings_Click();
        protected abstract void EditCell();

        public SmartAuditingBase() : this(IntPtr.Zero)
        { }

        /// <summary>
        /// Replaces the base list of accelerator characters ignored in non-blocking modal mode with
        /// the single character 'e'.
        /// </summary>
        protected override IEnumerable<char> NonBlockingModalIgnoredAcceleratorKeys { get; } = new List<char>() { 'e' };
        public SmartAuditingBase(IntPtr ParentHandle) : base(ParentHandle)
        {
            // Toolbar models are added before the close command is wired. The close command is the
            // same Cancel command the Cancel button uses, so closing the window runs
            // QAbtnCancel_Click.
            AddLeftControlModels();
            AddRightControlModels();
            WindowStateControllerViewModel.CloseWindowCommand = CancelClickCommand;

            WindowHotKeyConnector.Attach(this);
            // The manager hooks the grid at once if the window is already loaded, otherwise on its
            // Loaded event.
            _tabNavigationManager = new TabNavigationManager(this);
        }

        /// <summary>
        /// Both show entry points open the window non-blocking modal, where the base class would
        /// open it modeless.
        /// </summary>
        public override void Show()
        {
            Show(FormShowConstants.NonBlockingModal);
        }

        public override void ShowDialog()
        {
            Show(FormShowConstants.NonBlockingModal);
        }

        /// <summary>
        /// An edit request made with either Alt key down does not run yet; a PreviewKeyUp handler
        /// waits for Alt to be released and then calls EditCell. Without Alt, EditCell runs at
        /// once. Exceptions are logged, not rethrown.
        /// </summary>
        protected void EditClick(int selectedItemIndex)
        {
            try
            {
                if (Keyboard.IsKeyDown(Key.LeftAlt) ||
                    Keyboard.IsKeyDown(Key.RightAlt))
                {
                    //If we're already in edit mode then
                    //do nothing, otherwise add a new KeyUp
                    if (!_isAltKeyDownRepeating)
                    {
                        PreviewKeyUp += ButtonEditKeyUp;
                        _isAltKeyDownRepeating = true;
                    }
                }
                else
                {
                    EditCell();
                }

            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Key-ups other than Alt are ignored and leave the handler attached. An Alt key-up runs
        /// the pending edit, clears the flag and detaches this handler, so later Alt releases do
        /// nothing here.
        /// </summary>
        private void ButtonEditKeyUp(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.RightAlt || e.Key == Key.LeftAlt)
                {
                    EditCell();
                    _isAltKeyDownRepeating = false;
                    PreviewKeyUp -= ButtonEditKeyUp;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Each read of these command properties builds a new RelayCommand, so separate bindings
        /// hold separate instances that call the same abstract method.
        /// </summary>
        public ICommand DataGridDoubleClickCommand =>
            new RelayCommand(
                _ =>
                {
                    QAdatagridTracedCells_MouseDoubleClick();
                });

        public ICommand MyEditCommand => new RelayCommand(_ =>
        {
            QAbtnEdit_Click();
        });

        public ICommand MyOkCommand => new RelayCommand(_ =>
        {
            QAbtnOK_Click();
        });

        /// <summary>
        /// Its action is empty, so binding it to a gesture makes that gesture do nothing.
        /// </summary>
        public ICommand DataGridDoNothingCommand => new RelayCommand(_ =>
        {
            ;
        });

        /// <summary>
        /// Used both as the window close command and as the Cancel button's command.
        /// </summary>
        private ICommand CancelClickCommand => new RelayCommand(_ =>
        {
            QAbtnCancel_Click();
        });

        private void AddLeftControlModels()
        {

            // A 20 by 20 image button with a 2-unit margin on each side that calls
            // QAbtnSettings_Click.
            ButtonDataModel settingButton = new ImageButtonDataModel(
                    "QAbtnSettings",
                    new Uri("pack://application:,,,/BrataRex;component/Resources/Images/options_belrevo@1x.png"),
                    new Size(20, 20),
                    new Thickness(2, 2, 2, 2),
                    new RelayCommand(_ =>
                    {
                        QAbtnSettings_Click();
                    }));
            LeftControlModelsSource.Add(settingButton);

            HyperlinkDataModel help = new HyperlinkDataModel(
               new Uri("pack://application:,,,/BrataRex;component/Resources/Images/icon-info1.png"),
               new RelayCommand(_ =>
               {
                   QAhyperlinkInfo_Click();
               }),
               "Smart Auditing Help");
            LeftControlModelsSource.Add(help);
        }

        /// <summary>
        /// Opens the help page through Process.Start. If the process cannot be started, the failure
        /// is logged and the window stays as it is.
        /// </summary>
        private void QAhyperlinkInfo_Click()
        {
            try
            {
                System.Diagnostics.Process.Start("https://docs.example/oa/pages/21529");
            }
            catch (Exception ex)
            {
                Logger.LogError("OpenOaWindow : Exception while opening link in browser",
                    ex);
            }
        }

        private void AddRightControlModels()
        {
            // OK and Cancel go to the right-hand area, OK first.
            ButtonDataModel buttonOk = new ButtonDataModel(
                "QAbtnOK",
                "OK",
                MyOkCommand,
                "Go to currently selected cell (Enter)");
            RightControlModelsSource.Add(buttonOk);

            ButtonDataModel buttonCancel = new ButtonDataModel(
                "QAbtnCancel",
                "Cancel",
                CancelClickCommand,
                "Return to origin cell (Esc)",
                false,
                true);
            RightControlModelsSource.Add(buttonCancel);
        }

        /// <summary>
        /// While the window is shown, interaction with the host application is switched off through
        /// its Interactive property. Errors are logged, so a failure here does not stop the window.
        /// </summary>
        protected override void DisableParentWindow()
        {
            try
            {
                //Keep the user from interferring with active Qwkbk
                DMUtilities.Globals.ExcelApplication.Interactive = false;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Restores interactive mode. A failure is only logged, so the host stays non-interactive
        /// if this call throws.
        /// </summary>
        protected override void EnableParentWindow()
        {
            try
            {
                DMUtilities.Globals.ExcelApplication.Interactive = true;
            }
            catch (Exception ex)
            {
                Logger.LogError("Unable to re-enable Excel interactive mode",
                    ex);
            }
        }

        /// <summary>
        /// Immutable description of one grid row: a display address, an address, the cell value,
        /// and whether the cell is the origin or the result. Both flags default to false.
        /// </summary>
        protected class CellModel
        {
            public CellModel(string displayAddress, string address, string value, bool isOrigin = false, bool isResult = false)
            {
                DisplayAddress = displayAddress;
                Address = address;
                Value = value;
                IsOrigin = isOrigin;
                IsResult = isResult;
            }

            public string DisplayAddress { get; }
            public string Address { get; }
            public string Value { get; }
            public bool IsOrigin { get; }
            public bool IsResult { get; }
        }

        /// <summary>
        /// Adjusts Tab and Shift+Tab for the grid. It remembers the row that was selected when
        /// focus left the grid. When focus comes back by Tab, it sends focus to the first tab-stop
        /// cell of that row, counting from the left for Tab and from the right for Shift+Tab.
        /// </summary>
        private class TabNavigationManager
        {
            private readonly Window _smartAuditingWindow;
            private SmartAuditingDataGrid _grid;
            private DataGridRow _lastFocusedRow;
            private bool _isHandlingKeyboardFocus;

            public TabNavigationManager(Window smartAuditingWindow)
            {
                // A null window fails here at once, before any Loaded hook is attempted.
                _smartAuditingWindow = smartAuditingWindow ?? throw new ArgumentNullException(nameof(smartAuditingWindow));

                // The grid can only be found in the visual tree after the window is loaded, so the
                // search is put off until then.
                if (_smartAuditingWindow.IsLoaded)
                {
                    FindAndHookDataGridEvents();
                }
                else
                {
                    // This handler stays subscribed, but FindAndHookDataGridEvents returns early
                    // once a grid is stored, so a second Loaded adds no duplicate grid handlers.
                    _smartAuditingWindow.Loaded += (o, e) =>
                    {
                        try
                        {
                            FindAndHookDataGridEvents();
                        }
                        catch (Exception ex)
                        {
                            Logger.LogError("Exception in TabNavigationManager._smartAuditingWindow.Loaded", ex);
                        }
                    };
                }
            }

            private void FindAndHookDataGridEvents()
            {
                if (_grid != null) return;

                // If no grid is found, _grid stays null, no grid handlers are attached and the
                // grid keeps its default Tab behaviour.
                _grid = _smartAuditingWindow.TryFindVisualChild<SmartAuditingDataGrid>();

                if (_grid == null)
                {
                    Logger.LogError($"{GetType().FullName} : Could not find {nameof(SmartAuditingDataGrid)}.  May see unexpected TAB behavior.");
                    return;
                }

                _grid.LostKeyboardFocus += _grid_LostKeyboardFocus;
                _grid.GotKeyboardFocus += _grid_GotKeyboardFocus;
                _grid.PreviewKeyDown += _grid_PreviewKeyDown;
            }

            internal bool IsFocusOnLeftMostTabstopColumn => IsFocusOnEdgeTabStopColumn(true);

            internal bool IsFocusOnRightMostTabstopColumn => IsFocusOnEdgeTabStopColumn();

            /// <summary>
            /// Walks the selected row's cells from the left edge (ascending) or the right edge
            /// (descending). It stops at the first cell that is a tab stop or holds focus and
            /// returns whether that cell holds focus. Take three columns where column 0 is not a
            /// tab stop and column 1 is. Focus in column 1 gives true for the left check. Focus in
            /// column 2 gives false, because the walk stops at column 1. No selection, no row
            /// container or any exception gives false.
            /// </summary>
            private bool IsFocusOnEdgeTabStopColumn(bool isLeftEdgeCheck = false)
            {
                try
                {
                    if (_grid.SelectedCells.Count == 0)
                    {
                        return false;
                    }

                    var row = _grid.SelectedRow;

                    if (row == null)
                    {
                        return false;
                    }

                    foreach (var i in GlobalExtensions.Range(0, _grid.Columns.Count, isLeftEdgeCheck ? ListSortDirection.Ascending : ListSortDirection.Descending))
                    {
                        var cell = _grid.GetCell(row, i);

                        if (cell.IsTabStop || cell.IsKeyboardFocusWithin)
                        {
                            return cell.IsKeyboardFocusWithin;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }

                return false;
            }


            private void _grid_PreviewKeyDown(object sender, KeyEventArgs e)
            {
                try
                {
                    // Shift+Tab from the leftmost tab-stop cell moves focus out of the grid to the
                    // previous element. The key is marked handled so the grid's own Tab handling
                    // does not move it to another cell.
                    if (Keyboard.Modifiers == ModifierKeys.Shift &&
                         e.Key == Key.Tab &&
                         IsFocusOnLeftMostTabstopColumn)
                    {
                        _grid.MoveFocus(new TraversalRequest(FocusNavigationDirection.Previous));
                        e.Handled = true;
                    }
                    else if (e.Key == Key.Tab &&
                            (Keyboard.Modifiers|ModifierKeys.None) == 0 &&
                            IsFocusOnRightMostTabstopColumn)
                    {
                        // Plain Tab from the rightmost tab-stop cell is replaced by a wrapped
                        // downward traversal from the grid, and the key is marked handled.
                        var traversalRequest = new TraversalRequest(FocusNavigationDirection.Down) { Wrapped = true };
                        _grid.MoveFocus(traversalRequest);
                        e.Handled = true;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }
            }

            /// <summary>
            /// Keyboard focus events bubble up from cells, so this runs for focus changes inside
            /// the grid as well. The body acts only when nothing is selected or when a row was
            /// remembered as focus last left the grid.
            /// </summary>
            private void _grid_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
            {
                try
                {
                    //Have to handle TAB behaviors for our grid due to non-standard internal focus accommodations.
                    if (_grid.SelectedIndex == -1 || _lastFocusedRow != null)
                    {
                        // _isHandlingKeyboardFocus blocks the re-entry caused when
                        // SetFocusToColumnOnTab focuses a cell, which raises this event again.
                        if (_grid.IsKeyboardFocusWithin && !_isHandlingKeyboardFocus)
                        {
                            //Make sure we have a selected row.
                            if (_grid.SelectedIndex == -1)
                            {
                                // With no selection, the first row is selected and remembered. Its
                                // container can still be null, and then FindFirstTabStopCell falls
                                // back to SelectedRow.
                                _grid.SelectedIndex = 0;
                                _lastFocusedRow = _grid.SelectedRow;
                            }

                            var modifiers = e.KeyboardDevice.Modifiers;
                            // Tab and Shift are read from the keyboard state at the moment focus
                            // arrives, so only focus that arrives with Tab down is redirected.
                            // Focus arriving any other way just clears the remembered row.
                            var tabDown = ((byte)e.KeyboardDevice.GetKeyStates(Key.Tab) & (byte)KeyStates.Down) > 0;
                            var shiftDown = ((int)modifiers & (int)ModifierKeys.Shift) > 0;

                            if (tabDown)
                            {
                                e.Handled = true;
                                SetFocusToColumnOnTab(shiftDown);
                            }

                            // Clearing the remembered row makes later focus changes within the
                            // grid skip this block until focus leaves the grid again.
                            _lastFocusedRow = null;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }
            }

            /// <summary>
            /// Tab lands on the first tab-stop cell counting from the left, Shift+Tab on the first
            /// counting from the right. With no such cell, focus is not moved. The flag is reset in
            /// finally, so an early return or an exception does not leave the focus handler
            /// blocked.
            /// </summary>
            private void SetFocusToColumnOnTab(bool isShift)
            {
                _isHandlingKeyboardFocus = true;
                try
                {
                    var cellContainer = _grid.FindFirstTabStopCell(_lastFocusedRow, !isShift);

                    if (cellContainer == null)
                    {
                        return;
                    }

                    cellContainer.Focus();
                }
                finally
                {
                    _isHandlingKeyboardFocus = false;
                }
            }

            private void _grid_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
            {
                try
                {
                    // Lost-focus events also bubble up when focus moves between cells, so the row
                    // is remembered only when focus has left the grid and a row is selected.
                    var row = _grid.SelectedRow;

                    if (!_grid.IsKeyboardFocusWithin && row != null)
                    {
                        _lastFocusedRow = row;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }
            }
        }
    }
}
