/*
 * Hosts an identifier typeahead widget from TypeaheadFactory in the _wpfIdWidgetHost panel and
 * passes identifiers entered there to the IdentifierListViewModel set as DataContext. Initialize
 * creates the widget lazily and is tried on Loaded, on becoming visible and once a connection is
 * reported; it completes only when the factory returns a widget. From then on, SetTypes pushes the
 * view model's IdLookupArgs or IdLookupTypeArgs to the widget whenever those values or the
 * DataContext change. Identifiers reach the view model through IdentifierEntered, while F4 toggles
 * cell-reference forms and a picker form can add a cell address.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Office.CellRefPicker;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for IdentifiersListControl.xaml
    /// </summary>
    public partial class IdentifiersListControl : UserControl
    {
        #region Fields

        /// <summary>
        /// Null until Initialize gets a widget from the factory; SetTypes, the lost-focus handler,
        /// ClearAll and the picker's close handler check it before using it.
        /// </summary>
        private SyneTia.IDWidgetWPFControl _wpfIdWidget;

        /// <summary>
        /// Defaults to false, which is multi-identifier mode; when true, entries go in one at a
        /// time and SetTypes does not add WIDGET_BASIC_MODE.
        /// </summary>
        public static readonly DependencyProperty IsSingleIdentifierProperty =
            DependencyProperty.Register("IsSingleIdentifier",
                typeof(bool),
                typeof(IdentifiersListControl),
                new PropertyMetadata(false));

        /// <summary>
        /// _isInitialized becomes true only after a widget has been obtained and wired, so
        /// Initialize keeps retrying until then; _isTypeaheadAddedToHost stops the widget from
        /// being added to the host panel twice.
        /// </summary>
        private bool _isInitialized = false;
        private bool _isTypeaheadAddedToHost = false;

        #endregion

        public IdentifiersListControl()
        {
            try
            {
                //making sure .Net loads the dependent references in the dll so that the layering check doesn't fail
                var obj = new Platform.Presentation.Animators.FractionDistanceAnimator();

                InitializeComponent();

                this.Loaded += IdentifiersListControl_Loaded;
            }
            catch (System.Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public bool IsSingleIdentifier
        {
            get { return (bool)GetValue(IsSingleIdentifierProperty); }
            set { SetValue(IsSingleIdentifierProperty, value); }
        }

        #region methods

        #region designer methods

        private void IdentifiersListControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Each Loaded attaches the visibility handler, which retries Initialize whenever
                // the control becomes visible.
                this.IsVisibleChanged += IdentifiersListControl_IsVisibleChanged;
                Initialize();

                // If no widget could be obtained, OnConnectionStatusChanged is registered through
                // ConnectionMonitor.AddEventHandlerAndFire so that Initialize runs again once a
                // connected status arrives.
                if (!this._isInitialized)
                    ConnectionMonitor.AddEventHandlerAndFire(OnConnectionStatusChanged);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void IdentifiersListControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                // Initialize returns at once when it has already completed, so later visibility
                // changes do nothing after the first success.
                if (this.IsVisible)
                    Initialize();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void SetTypes(string types)
        {
            // Example: SetTypes("X") sends TYPES=X, together with the fixed IDENT_RESOLUTION and
            // USE_COMPOSITE entries, to the dictionary overload.
            Dictionary<string, string> args = new Dictionary<string, string>();
            args["IDENT_RESOLUTION"] = "TICKER_REGION";
            args["USE_COMPOSITE"] = "TRUE";
            args["TYPES"] = types;
            SetTypes(args);
        }

        public void SetTypes(Dictionary<string, string> args)
        {
            // Does nothing before Initialize has obtained a widget; Initialize applies the view
            // model's lookup arguments itself once the widget exists.
            if (this._wpfIdWidget != null)
            {
                // WIDGET_BASIC_MODE is written into the dictionary passed in, so a view model's
                // IdLookupArgs dictionary keeps that entry after this call.
                if (!IsSingleIdentifier)
                    args["WIDGET_BASIC_MODE"] = "TRUE";

                _wpfIdWidget.SetArgs(args);
                _wpfIdWidget.SetDefaultWidgetText(BelreVo.TaskPane.Panes.Insert.Properties.Resources.EnterID);
                _wpfIdWidget.SetTooltip(BelreVo.TaskPane.Panes.Insert.Properties.Resources.EnterID);
                _wpfIdWidget.SetOfficeWindowCallback(Globals.GetActiveOfficeWindow);
            }            
        }

        private void OnConnectionStatusChanged(object sender, ConnectionStatusChangedEventArgs e)
        {
            try
            {
                // Disconnected notifications are ignored. The first connected one unsubscribes
                // this handler, so Initialize is retried from here only once, while visibility
                // changes can still retry it later.
                if (e.IsConnected == false) return;
                ConnectionMonitor.ConnectionStatusChanged -= OnConnectionStatusChanged;
                this.Initialize();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void Initialize()
        {
            if (this._isInitialized) return;

            // The factory may return null; in that case all of the setup below is skipped and
            // _isInitialized stays false.
            _wpfIdWidget = BelreVo.TaskPane.Lib.TypeaheadFactory.GetTypeahead(BelreVo.TaskPane.Lib.TypeaheadTypes.FullFeaturedTypeahead);

            if (_wpfIdWidget != null)
            {
                //Set tooltips
                System.Windows.Controls.MenuItem mnu = _wpfIdWidget.FindName("benchmarkMenu") as System.Windows.Controls.MenuItem;
                if (mnu != null)
                    mnu.ToolTip = BelreVo.TaskPane.Panes.Insert.Properties.Resources.IdentifierLookup;
                // Identifiers confirmed in the widget arrive in IdentifierEntered, and Space and
                // F4 presses are intercepted by the preview key handler.
                _wpfIdWidget.IdentifierChanged += IdentifierEntered;
                _wpfIdWidget.SetDefaultWidgetText(BelreVo.TaskPane.Panes.Insert.Properties.Resources.EnterID);
                _wpfIdWidget.SetTooltip(BelreVo.TaskPane.Panes.Insert.Properties.Resources.EnterID);
                _wpfIdWidget.PreviewKeyDown += _wpfIdWidget_PreviewKeyDown;

                // The view model's current lookup arguments are applied now, with the IdLookupArgs
                // dictionary preferred over the IdLookupTypeArgs string; later changes to either
                // reach SetTypes through PropertyChanged.
                IdentifierListViewModel insertVm = this.DataContext as IdentifierListViewModel;
                if (insertVm != null)
                {
                    insertVm.PropertyChanged += insertViewModel_PropertyChanged;

                    if (insertVm.IdLookupArgs != null)
                        SetTypes(insertVm.IdLookupArgs);
                    else if (!String.IsNullOrEmpty(insertVm.IdLookupTypeArgs))
                        SetTypes(insertVm.IdLookupTypeArgs);
                }

                // Later DataContext changes subscribe the new view model and apply its lookup
                // arguments.
                this.DataContextChanged += IdentifiersListControl_DataContextChanged;

                var typeaheadControl = _wpfIdWidget.GetTypeaheadControl();
                // Focus leaving the inner typeahead control commits any typed text as an
                // identifier.
                if (typeaheadControl != null)
                    typeaheadControl.LostKeyboardFocus += IdentifiersListControl_LostFocus;

                if (!_isTypeaheadAddedToHost)
                {
                    _wpfIdWidgetHost.Children.Add(_wpfIdWidget);
                    _isTypeaheadAddedToHost = true;
                }

                if (this.DataContext != null)
                {
                    // listVm is the same DataContext cast as insertVm above; subscribing lets the
                    // view model ask the control to enter an identifier through
                    // IdentifierEnterRequest.
                    var listVm = this.DataContext as IdentifierListViewModel;
                    if (listVm != null)
                        listVm.IdentifierEnterRequest += IdentifierEnterRequest;
                }

                this._isInitialized = true;
            }
        }

        private void IdentifierEnterRequest(object sender, IdentifierListViewModel.IdentifierEnterRequestEventArgs e)
        {
            try
            {
                SetIdentifierAndEnter(e.Identifier);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Catch the key stroke F4 while editing, that triggers a request to convert the active identifier to
        /// a cell reference expression.
        /// </summary>
        private void _wpfIdWidget_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Space while the lookup menu holds keyboard focus runs a widget command that
                // opens the lookup dialog, instead of typing a space.
                if (e.Key == System.Windows.Input.Key.Space)
                {
                    System.Windows.Controls.Menu lookupMenu = _wpfIdWidget.FindName("lookupButton") as System.Windows.Controls.Menu;
                    if (lookupMenu != null && lookupMenu.IsKeyboardFocusWithin)
                    {
                        e.Handled = true;
                        _wpfIdWidget.RunCommand("LAUNCH_DLG=IL");
                    }
                }

                // Plain F4, without Alt, Ctrl or Shift, is intercepted only when the view model
                // enables cell referencing.
                if (IsCellReferencingEnabled && 
                    e.Key == System.Windows.Input.Key.F4 &&
                    ((e.KeyboardDevice.Modifiers & ModifierKeys.Alt) == 0) &&
                    ((e.KeyboardDevice.Modifiers & ModifierKeys.Control) == 0) &&
                    ((e.KeyboardDevice.Modifiers & ModifierKeys.Shift) == 0))
                {
                    string currentText = _wpfIdWidget.GetCurrentText();
                    
                    if (!string.IsNullOrWhiteSpace(currentText))
                    {
                        SingleCellReferenceExpression refExpression = new SingleCellReferenceExpression();
                        refExpression.SetExpression(currentText);
                        // Text that parses as a single cell reference is switched to its other
                        // form by ToggleForm and written back into the widget; any other text is
                        // left as typed.
                        if (refExpression.IsReference &&
                            !string.IsNullOrEmpty(refExpression.Expression))
                        {
                            refExpression.ToggleForm();

                            _wpfIdWidget.SetIdentsStr(refExpression.Expression);
                        }
                    }

                    // F4 is consumed even when the text is blank or is not a reference, so it
                    // never reaches other handlers.
                    e.Handled = true;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void IdentifiersListControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                // The new view model is subscribed and its lookup arguments are applied; a
                // DataContext of another type is ignored.
                IdentifierListViewModel vm = this.DataContext as IdentifierListViewModel;

                if (vm != null)
                {
                    vm.PropertyChanged += insertViewModel_PropertyChanged;
                    vm.IdentifierEnterRequest += IdentifierEnterRequest;

                    if (vm.IdLookupArgs != null)
                        SetTypes(vm.IdLookupArgs);
                    else if (!String.IsNullOrEmpty(vm.IdLookupTypeArgs))
                        SetTypes(vm.IdLookupTypeArgs);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void insertViewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Reads the current DataContext rather than the sender. The matching SetTypes overload
            // runs for IdLookupTypeArgs or IdLookupArgs, and any other property name does nothing.
            if (e.PropertyName == "IdLookupTypeArgs")
            {
                var vm = this.DataContext as IdentifierListViewModel;
                if (vm != null)
                {
                    SetTypes(vm.IdLookupTypeArgs);
                    return;
                }
            }
            if (e.PropertyName == "IdLookupArgs")
            {
                var vm = this.DataContext as IdentifierListViewModel;
                if (vm != null)
                {
                    SetTypes(vm.IdLookupArgs);
                    return;
                }
            }
        }

        #endregion

        private void IdentifiersListControl_LostFocus(object sender, RoutedEventArgs e)
        {
            // These guards run outside the try: with no widget, no inner control, or focus still
            // somewhere inside the typeahead, nothing is committed.
            if (this._wpfIdWidget == null) return;
            var typeaheadControl = _wpfIdWidget.GetTypeaheadControl();
            if (typeaheadControl == null) return;
            if (typeaheadControl.IsKeyboardFocusWithin) return;

            try
            {
                EnterTextAsIdentifier();
            }
            catch (System.Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void IdentifierListBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Plain F4 on the identifier list toggles anchoring of the selected
                // IdentifierViewModel, and the key is consumed whether or not anything is
                // selected.
                if (IsCellReferencingEnabled &&
                    e.Key == System.Windows.Input.Key.F4 &&
                    ((e.KeyboardDevice.Modifiers & ModifierKeys.Alt) == 0) &&
                    ((e.KeyboardDevice.Modifiers & ModifierKeys.Control) == 0) &&
                    ((e.KeyboardDevice.Modifiers & ModifierKeys.Shift) == 0))
                {
                    ListBox listBox = sender as ListBox;

                    if (listBox != null)
                    {
                        IdentifierViewModel idVm = listBox.SelectedItem as IdentifierViewModel;
                        if (idVm != null)
                        {
                            idVm.ToggleAnchoring();
                        }
                    }

                    e.Handled = true;
                }
            }
            catch (Exception ex)
            {
                BelreVo.TaskPane.Lib.TPLogger.Error(ex);
            }
        }

        private void IdentifiersList_ClearAll(object sender, RoutedEventArgs e)
        {
            IdentifierListViewModel insertVm = this.DataContext as IdentifierListViewModel;

            if (insertVm == null) return;
            // The clear command gets a null parameter, and focus then returns to the widget.
            insertVm.ClearIdentifiersCommand.Execute(null);
            if (_wpfIdWidget != null)
                _wpfIdWidget.Focus();
        }

        private void EnterTextAsIdentifier()
        {
            try
            {
                string strID = _wpfIdWidget.GetCurrentText();
                // Null or empty text commits nothing. The widget is cleared first, with ClearBox
                // in single mode and ClearWidget otherwise, and SetIdentifierAndEnter then adds
                // the text back as an identifier before passing it on.
                if (String.IsNullOrEmpty(strID)) return;
                if (this.IsSingleIdentifier)
                    _wpfIdWidget.ClearBox();
                else
                    _wpfIdWidget.ClearWidget();

                SetIdentifierAndEnter(strID);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Change the current content of the WPF_ID_WIDGET to identifier and enter it
        /// </summary>
        private void SetIdentifierAndEnter(string identifier)
        {
            try
            {
                // The text is added to the widget before IdentifierEntered runs, because in multi
                // mode that method reads every identifier from the widget rather than from the
                // event's list. Example: with text X in multi mode, X is added to the widget,
                // returned by GetAllIdents, sent to the view model, and then the widget is
                // cleared.
                _wpfIdWidget.AddIdentsStr(identifier, null);
                List<string> identifiers = new List<string>(new[] { identifier });
                IdentifierEntered(this, new SyneTia._DLorraNexEvents_IdentifierChangedEvent(identifiers));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void IdentifierEntered(object sender, SyneTia._DLorraNexEvents_IdentifierChangedEvent e)
        {
            try
            {
                IdentifierListViewModel insertVm = this.DataContext as IdentifierListViewModel;
                if (insertVm != null)
                {
                    // Single mode clears the box and adds only the event's first identifier; a
                    // null or empty list adds nothing.
                    if (this.IsSingleIdentifier)
                    {
                        _wpfIdWidget.ClearBox();
                        if (e.identifiers != null && e.identifiers.Count > 0)
                            insertVm.AddIdentifier(e.identifiers[0]);
                    }
                    else
                    {
                        // Over the threshold, a warning is shown. Answering Yes clears the box and
                        // sends nothing to the view model, while No goes on to add them all.
                        if (insertVm.IsOverIdentifiersThreshold(_wpfIdWidget.GetAllIdents()) &&
                            FdsMessageBox.ShowYesNo(insertVm.IdSlowDownWarningString) == FdsMessageBox.YesNo.Yes)
                        {
                            _wpfIdWidget.ClearBox();
                            return;
                        }

                        // Every identifier held by the widget goes to the view model in the
                        // widget's order, and then the widget is cleared.
                        foreach (string strIdentifier in _wpfIdWidget.GetAllIdents())
                            insertVm.AddIdentifier(strIdentifier);
                        _wpfIdWidget.ClearWidget();
                    }
                    // After any additions, the list is scrolled to its last entry.
                    if (this.IdentifierListBox.Items.Count > 0)
                        this.IdentifierListBox.ScrollIntoView(this.IdentifierListBox.Items[this.IdentifierListBox.Items.Count - 1]);
                    // have to do this so that the binding that data binds the CanExecute of the selectIdentifiersCommand get reevaluated
                    System.Windows.Input.CommandManager.InvalidateRequerySuggested();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Only allow cell referencing if the parent view model says to allow it.
        /// </summary>
        private bool IsCellReferencingEnabled
        {
            get
            {
                // Without an IdentifierListViewModel as DataContext, cell referencing is off and
                // F4 is not intercepted.
                if (this.DataContext == null)
                {
                    return false;
                }
                IdentifierListViewModel viewModel = this.DataContext as IdentifierListViewModel;
                if (viewModel == null)
                {
                    return false;
                }

                return viewModel.IsCellReferencingEnabled;
            }
        }

        /// <summary>
        /// Launch the cell ref picker form, which allows the user to select or type a reference in.
        /// </summary>
        private void LaunchCellRefPicker(object sender, RoutedEventArgs e)
        {
            try
            {
                // The picker is created with true passed to its constructor and titled Identifier;
                // its Closed handler uses the chosen address.
                SidebarCellRefPicker cellRefPickerForm = new SidebarCellRefPicker(true)
                    {
                        Text = "Identifier"
                    };
                cellRefPickerForm.Closed += CellRefPickerForm_Closed;

                // The picker is shown only while the application is available. It is owned by the
                // hosting form in a single-document interface and by a wrapper around the
                // application window otherwise; when the application is unavailable, the form is
                // created but never shown.
                if (AppDependentObjectFactory.IsAppAvailable)
                {
                    if (Globals.OfficeApplication.IsSingleDocumentInterface)
                    {
                        cellRefPickerForm.Show(Globals.HostingForm);
                    }
                    else
                    {
                        WindowWrapper excelWindow = AppDependentObjectFactory.NewExcelWindowWrapper();
                        cellRefPickerForm.Show(excelWindow);
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// When the cell ref picker form closes, get its value and set it to the control.
        /// </summary>
        private void CellRefPickerForm_Closed(object sender, EventArgs e)
        {
            try
            {
                // The sender must be a CellRefPickerForm for its address to be used and for the
                // handler to be removed. A non-blank address goes straight to the view model,
                // bypassing the widget as well as the single-identifier and threshold checks.
                CellRefPickerForm form = sender as CellRefPickerForm;
                IdentifierListViewModel viewModel = this.DataContext as IdentifierListViewModel;

                if (viewModel != null && form != null)
                {
                    if (!string.IsNullOrWhiteSpace(form.SelectedCellAddress))
                    {
                        viewModel.AddIdentifier(form.SelectedCellAddress);
                    }
                    form.Closed -= CellRefPickerForm_Closed;
                }

                // Focus goes back to the widget whether or not an address was chosen.
                if (_wpfIdWidget != null)
                {
                    _wpfIdWidget.Focus();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion
    }
}
