/*
 * Code-behind for the hotkey editor. KeyActionBindingsView shows the binding groups, and
 * ListOfAvailableKeyActions shows every selectable key action. SelectedKeyActionBinding is exposed
 * with change notification, and it relays changes made inside the selected binding. The assign,
 * remove and reset buttons each confirm through ConfirmationDialog and then mutate the model
 * objects passed to Load in place. Those same lists are later handed back to the application on
 * OK. Both OK and Cancel store the selected tab index in user settings before the application
 * closes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Presentation;
using BelreVo.Utilities.Atlas;
using HotkeyManager.Models;
using System.Linq;

namespace HotkeyManager {
    /// <summary>
    /// Interaction logic for HotkeyManagerDialog.xaml
    /// </summary>
    public partial class HotkeyManagerDialog : UserControl, INotifyPropertyChanged {
        /// <summary>
        /// Set once in the constructor. It supplies HostHwnd, which owns each confirmation prompt,
        /// and it receives the close and save requests.
        /// </summary>
        private HotkeyManagerApplication _parentApplication = null;
        private KeyActionBinding _selectedKeyActionBinding = null;
        
        public HotkeyManagerDialog(HotkeyManagerApplication parentApplication) {
            // Must run before LoadSavedSelectedTab, because that method uses the
            // KeyActionBindingsView element that InitializeComponent creates.
            InitializeComponent();

            _parentApplication = parentApplication;

            // Load the original tab selection from properties
            LoadSavedSelectedTab();  
        }

        public void Load(
            List<KeyActionBindingGroup> keyActionBindingGroupsModel,
            List<KeyAction> availableKeyActionsModel) {

            // No copies are made. Edits go straight into these lists, and OnOkButtonClicked later
            // reads them back through ItemsSource.
            KeyActionBindingsView.ItemsSource = keyActionBindingGroupsModel;
            this.ListOfAvailableKeyActions.ItemsSource = availableKeyActionsModel;
        }

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(string propertyName) {
            if (this.PropertyChanged != null) {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Any property change on the selected binding, such as a new BoundKeyAction, is re-raised
        /// as a change of SelectedKeyActionBinding, so whatever reads through that property
        /// updates.
        /// </summary>
        private void OnSelectedKeyActionBindingSubPropertyChanged(
            object sender,
            PropertyChangedEventArgs e) {

            NotifyPropertyChanged("SelectedKeyActionBinding");
        }

        public KeyActionBinding SelectedKeyActionBinding {
            get {
               return _selectedKeyActionBinding;
            } set {
                // The old binding is unsubscribed first. Otherwise a binding that is no longer
                // selected would keep raising change notifications for this control.
                if(_selectedKeyActionBinding != null) {
                    _selectedKeyActionBinding.PropertyChanged -=
                        OnSelectedKeyActionBindingSubPropertyChanged;
                }

                _selectedKeyActionBinding = value;

                if(_selectedKeyActionBinding != null) {
                    _selectedKeyActionBinding.PropertyChanged +=
                        OnSelectedKeyActionBindingSubPropertyChanged;
                }

                NotifyPropertyChanged("SelectedKeyActionBinding");
            }
        }

        private void OnKeyBindingGroupSelectionChanged(
            object sender,
            SelectionChangedEventArgs args) {

            // When a selection change does not add exactly one item (for example, the selection is
            // cleared), the edited binding is reset to null. The Assign and Remove buttons then
            // have nothing to act on.
            if (args.AddedItems.Count != 1) {
                SelectedKeyActionBinding = null;
            }
        }

        private void OnKeyActionBindingSelectedToEdit(
            object sender,
            SelectionChangedEventArgs args) {

            if (SelectedKeyActionBinding == null) {
                return;
            }

            // Deferred at Render priority so the scroll runs after the current selection change
            // has been processed. The lambda reads SelectedKeyActionBinding when it runs, not when
            // it is queued.
            this.
                Dispatcher.
                BeginInvoke(
                    System.Windows.Threading.DispatcherPriority.Render, 
                    new Action(() => {
                        ListOfAvailableKeyActions.ScrollIntoView(SelectedKeyActionBinding.BoundKeyAction);
                    })
                );
        }

        /// <summary>
        /// Moves a key action from previousBinding, its current holder, to newBinding, the binding
        /// being edited. This happens only after the swap prompt is confirmed.
        /// </summary>
        private void ReassignKeyActionFromOldBindingToNewBinding(
            KeyActionBinding previousBinding,
            KeyActionBinding newBinding) {

            if(previousBinding == null) {
                Log.Error("ReassignKeyActionToADifferentBinding: previousBinding was null.");
                return;
            }

            if (previousBinding.BindingDescription == null) {
                Log.Error("ReassignKeyActionToADifferentBinding: previousBinding.BindingDescription was null.");
                return;
            }

            if (previousBinding.BindingDescription == null) {
                Log.Error("ReassignKeyActionToADifferentBinding: previousBinding.BindingDescription was null.");
                return;
            }

            if (previousBinding.BoundKeyAction == null) {
                Log.Error("ReassignKeyActionToADifferentBinding: previousBinding.BoundKeyAction was null.");
                return;
            }

            if(newBinding == null) {
                Log.Error("ReassignKeyActionToADifferentBinding: newBinding was null.");
                return;
            }

            if (newBinding.BindingDescription == null) {
                Log.Error("ReassignKeyActionToADifferentBinding: newBinding.BindingDescription was null.");
                return;
            }

            var previousKeyActionString = previousBinding.BoundKeyAction.ToString();
            // Trailing periods are trimmed because the swap wording puts its own ". " and "?"
            // after each description. For example, "Opens a file." becomes "Opens a file" and so
            // avoids a doubled period.
            var previousBindingDescription = previousBinding.BindingDescription.TrimEnd(new char[] { '.' });
            var newBindingDescription = newBinding.BindingDescription.TrimEnd(new char[] { '.' });

            if (ConfirmationDialog.ShowSwapHotkeyBindingDialog(
                this._parentApplication.HostHwnd,
                previousKeyActionString,
                previousBindingDescription,
                newBindingDescription) == MessageBoxResult.OK) {

                // The new binding takes the key action before the old holder is set to UNDEFINED,
                // so one key action is never left on two bindings.
                newBinding.BoundKeyAction = previousBinding.BoundKeyAction;
                previousBinding.BoundKeyAction = KeyAction.UNDEFINED;

                // Pushes the list's current SelectedItem back to its binding source after the
                // model change.
                this.ListOfAvailableKeyActions.GetBindingExpression(ListView.SelectedItemProperty).UpdateSource();
            }
        }

        /// <summary>
        /// Assigns a key action that no other binding holds.
        /// </summary>
        private void AssignKeyActionToBinding(
            KeyAction keyAction, 
            KeyActionBinding binding) {

            if(binding == null) {
                Log.Error("AssignKeyActionToBinding: binding was null.");
                return;
            }

            if (binding.BindingDescription == null) {
                Log.Error("AssignKeyActionToBinding: binding.BindingDescription was null.");
                return;
            }

            if(keyAction == null) {
                Log.Error("AssignKeyActionToBinding: keyAction was null.");
                return;
            }

            var oldKeyActionString = binding.BoundKeyAction.ToString();
            var newKeyActionString = keyAction.ToString();
            var bindingDescription = binding.BindingDescription.TrimEnd(new char[] { '.' });

            // The || short-circuits, so a binding that is currently UNDEFINED is assigned without
            // a prompt. Only replacing an existing key action asks for confirmation.
            if (binding.BoundKeyAction == KeyAction.UNDEFINED || 
                ConfirmationDialog.ShowRebindHotkeyDialog(
                    this._parentApplication.HostHwnd,
                    bindingDescription,
                    oldKeyActionString,
                    newKeyActionString) == MessageBoxResult.OK) {

                binding.BoundKeyAction = keyAction;

                this.ListOfAvailableKeyActions.GetBindingExpression(ListView.SelectedItemProperty).UpdateSource();
            }


        }

        /// <summary>
        /// Returns the first binding, in group and then binding order, whose BoundKeyAction equals
        /// keyAction. Returns null when no binding holds it.
        /// </summary>
        private KeyActionBinding FindBindingWithKeyAction(
            List<KeyActionBindingGroup> groups,
            KeyAction keyAction) {

            foreach(var group in groups) {
                foreach(var binding in group.Bindings) {
                    if(binding.BoundKeyAction.Equals(keyAction)) {
                        return binding;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Picking UNDEFINED or the binding's current action does nothing, since removal goes
        /// through the Remove button. If another binding already holds the picked action, the swap
        /// path runs. For example, if "Save" holds A and the user picks B, which "Open" holds,
        /// confirming gives "Save" B and leaves "Open" UNDEFINED. A itself is dropped, not handed
        /// to "Open".
        /// </summary>
        private void OnAssignButtonClicked(object sender, RoutedEventArgs e) {
            if(this.SelectedKeyActionBinding == null) {
                Log.Error("OnAssignButtonClicked: SelectedKeyActionBinding was null.");
                return;
            }

            if(this.SelectedKeyActionBinding.BoundKeyAction == null) {
                Log.Error("OnAssignButtonClicked: SelectedKeyActionBinding.BoundKeyAction  was null.");
                return;
            }

            var newKeyAction = this.ListOfAvailableKeyActions.SelectedItem as KeyAction;

            if(KeyAction.Equals(newKeyAction, KeyAction.UNDEFINED)) {
                return;
            }

            if(KeyAction.Equals(newKeyAction, this.SelectedKeyActionBinding.BoundKeyAction)) {
                return;
            }

            // The same list object that Load set as ItemsSource.
            var groups = this.KeyActionBindingsView.ItemsSource as List<KeyActionBindingGroup>;

            var selectedBinding = this.FindBindingWithKeyAction(groups, newKeyAction);
            if(selectedBinding != null) {
                this.ReassignKeyActionFromOldBindingToNewBinding(
                    selectedBinding,
                    this.SelectedKeyActionBinding
                );
                // Returning here keeps the swap path from falling through to a second, plain
                // assignment.
                return;
            }

            this.AssignKeyActionToBinding(newKeyAction, this.SelectedKeyActionBinding);
        }

        private void OnRemoveButtonClicked(object sender, RoutedEventArgs e) {
            if(this.SelectedKeyActionBinding == null) {
                Log.Error("OnRemoveButtonClicked: SelectedKeyActionBinding was null.");
                return;
            }

            if(this.SelectedKeyActionBinding.BoundKeyAction == null) {
                Log.Error("OnRemoveButtonClicked: SelectedKeyActionBinding.BoundKeyAction was null.");
                return;
            }

            if (this.SelectedKeyActionBinding.BindingDescription == null) {
                Log.Error("OnRemoveButtonClicked: SelectedKeyActionBinding.BindingDescription was null.");
                return;
            }

            var currentKeyActionString = this.SelectedKeyActionBinding.BoundKeyAction.ToString();
            var currentBindingDescription = this.SelectedKeyActionBinding.BindingDescription;

            // On confirmation the binding becomes UNDEFINED and the available list scrolls to that
            // entry, which LoadAvailableKeyActions places first.
            if (ConfirmationDialog.ShowRemoveBindingDialog(
                this._parentApplication.HostHwnd,
                currentKeyActionString,
                currentBindingDescription) == MessageBoxResult.OK) {

                this.SelectedKeyActionBinding.BoundKeyAction = KeyAction.UNDEFINED;

                this.
                    Dispatcher.
                    BeginInvoke(
                        System.Windows.Threading.DispatcherPriority.Render, 
                        new Action(() => {
                            ListOfAvailableKeyActions.
                                ScrollIntoView(SelectedKeyActionBinding.BoundKeyAction);

                        })
                    );
            }
        }

        /// <summary>
        /// One confirmation resets every binding in every group, with no prompt per binding.
        /// ResetBoundKeyActionToDefault decides what each binding's default is.
        /// </summary>
        private void OnDefaultButtonClicked(object sender, RoutedEventArgs e) {
            if(ConfirmationDialog.ShowResetHotkeyBindingsDialog(
                this._parentApplication.HostHwnd) != MessageBoxResult.OK) {

                return;
            }

            var groups = 
                this.KeyActionBindingsView.ItemsSource as List<KeyActionBindingGroup>;

            if (groups == null) {
                Log.Error("OnDefaultButtonClicked: groups was null.");
                return;
            }

            foreach (var group in groups) {
                foreach(var binding in group.Bindings) {
                    binding.ResetBoundKeyActionToDefault();
                }
            }
        }

        /// <summary>
        /// Restores the index kept in the application's user settings.
        /// </summary>
        private void LoadSavedSelectedTab() {
            KeyActionBindingsView.SelectedIndex = Properties.Settings.Default.SavedTabIndex;
        }

        private void SaveSelectedTab() {
            // Save persists the user settings, so the index survives to the next session.
            Properties.Settings.Default.SavedTabIndex = KeyActionBindingsView.SelectedIndex;
            Properties.Settings.Default.Save();
        }

        private void OnOkButtonClicked(object sender, RoutedEventArgs e) {
            // The tab index is saved first, because CloseAndSave closes the application.
            this.SaveSelectedTab();
            var groups = this.KeyActionBindingsView.ItemsSource as List<KeyActionBindingGroup>;
            _parentApplication.CloseAndSave(groups);
        }

        /// <summary>
        /// Only Close is called, with no State writes. Binding edits made in this session are left
        /// unsaved.
        /// </summary>
        private void OnCancelButtonClicked(object sender, RoutedEventArgs e) {
            this.SaveSelectedTab();
            _parentApplication.Close();
        }
    }
}
