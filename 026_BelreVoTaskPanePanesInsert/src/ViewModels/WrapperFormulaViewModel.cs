/*
 * Wraps a formula definition for a wrapper-function picker. Two kinds of command raise the same
 * Selected event: the main command sends no shortcut, and each shortcut's command sends its own.
 * Handlers can tell them apart through HasShortcut.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using static BelreVo.TaskPane.FuelService.Models.Formula;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class WrapperFormulaViewModel : ViewModelBase
    {
        #region Private Variables
        private ICommand _addWrapperFunctionCommand;
        #endregion

        public WrapperFormulaViewModel(FormulaDefinitionViewModel formulaDefinitionViewModel)
        {
            Definition = formulaDefinitionViewModel;
            // Shortcuts are built once, here, from the definition passed in; setting Definition
            // later does not rebuild them.
            InitializeShortcuts();
        }

        public FormulaDefinitionViewModel Definition { get; set; }

        public ICommand AddWrapperFunctionCommand
        {
            get
            {
                // The command is created on first read and reused after that.
                return _addWrapperFunctionCommand ?? (_addWrapperFunctionCommand = new RelayCommand(o =>
                {
                    this.OnSelected();
                }));
            }
        }

        private void OnSelected() {
            // Nothing is raised when no handler is attached.
            if (this.Selected != null) {
                // Sends null as the shortcut, so HasShortcut is false for the plain wrapper.
                this.Selected(this, new WrapperSelectedEventArgs(null));
            }
        }

        private void OnSelected(Shortcut shortcut) {
            if (this.Selected != null) {
                this.Selected(this, new WrapperSelectedEventArgs(shortcut));
            }
        }

        public class WrapperSelectedEventArgs : EventArgs
        {
          public WrapperSelectedEventArgs()
          {
            this.Shortcut = null;
          }

          public WrapperSelectedEventArgs(Shortcut shortcut)
          {
            this.Shortcut = shortcut;
          }

          /// <summary>
          /// False for the parameterless constructor and for the plain-wrapper command.
          /// </summary>
          public Boolean HasShortcut {
            get {
              return (this.Shortcut != null);
            }
          }

          public Shortcut Shortcut { get; private set; }
        }

        public event EventHandler<WrapperSelectedEventArgs> Selected;

        private void InitializeShortcuts() {
            Shortcuts = new List<WrapperFormulaShortcutViewModel>();
            foreach (Shortcut shortcut in Definition.Shorcuts) {
                Shortcuts.Add(new WrapperFormulaShortcutViewModel(this, shortcut));
            }
        }

        public List<WrapperFormulaShortcutViewModel> Shortcuts { get; set; }

        /// <summary>
        /// One entry per shortcut of the parent definition; its command reports that shortcut
        /// through the parent's Selected event.
        /// </summary>
        public class WrapperFormulaShortcutViewModel : ViewModelBase {
            #region Private Members
            private readonly WrapperFormulaViewModel _parent;
            private readonly Shortcut _shortcut;
            private ICommand _addWrapperFunctionCommand;
            #endregion

            public WrapperFormulaShortcutViewModel(WrapperFormulaViewModel wrapperFormulaViewModel, Shortcut shortcut) {
                _parent = wrapperFormulaViewModel;
                _shortcut = shortcut;
            }

            public String Description {
                get {
                    return _shortcut.Description;
                }
            }

            public ICommand AddWrapperFunctionCommand {
                get {
                    return _addWrapperFunctionCommand ?? (_addWrapperFunctionCommand = new RelayCommand(o => {
                        // A nested class can call the parent's private overload, so every shortcut
                        // raises the single Selected event.
                        _parent.OnSelected(_shortcut);
                    }));
                }
            }
        }
    }
}
