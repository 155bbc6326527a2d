/*
 * Holds the formula whose arguments the pane shows, which is either one formula instance or a
 * composite built from a multi-formula selection. Assigning Formula raises ArgumentsLoaded when
 * the new value is non-null, and always raises change notifications for the header and the two
 * composite warning flags, because these are computed from Formula. ClearFormula disposes the
 * current formula only when it asks to be disposed, and every SetFormula calls it before
 * assigning, so the old formula is released before it is replaced. The commands turn UI actions
 * into this class's events and ignore parameters of the wrong type.
 */
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using System;
using System.Windows.Input;
using Res = BelreVo.TaskPane.Panes.Insert.Properties.Resources;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaArgumentsViewModel : ViewModelBase
    {
        /// <summary>
        /// These events are raised only from the commands below, and only when a handler is
        /// attached.
        /// </summary>
        public event EventHandler<ArgumentInstanceEventArgs> FunctionSelected;
        public event EventHandler<ArgumentInstanceValueEventArgs> VariableArgFunctionSelected;
        public event EventHandler ArgumentsLoaded;
        public event EventHandler<ApwReferenceChangedEventArgs> ApwReferenceChanged;

        /// <summary>
        /// Event data naming the argument instance that the user acted on.
        /// </summary>
        public class ArgumentInstanceEventArgs : EventArgs
        {
            public ArgumentInstanceViewModel ArgumentInstanceViewModel { get; set; }

            public ArgumentInstanceEventArgs(ArgumentInstanceViewModel argumentInstanceViewModel)
            {
                this.ArgumentInstanceViewModel = argumentInstanceViewModel;
            }
        }

        public class ArgumentInstanceValueEventArgs : ArgumentInstanceEventArgs
        {
            public string Value { get; set; }

            public ArgumentInstanceValueEventArgs(ArgumentInstanceViewModel argumentInstanceViewModel, string value)
                : base(argumentInstanceViewModel)
            {
                this.Value = value;
            }
        }

        private IArgumentContainer _formula;
        public IArgumentContainer Formula
        {
            get
            {
                return _formula;
            }
            set
            {
                _formula = value;

                // ArgumentsLoaded fires only for a non-null formula, while the notifications below
                // fire on clearing too, so bound views reset when Formula becomes null.
                if (_formula != null && ArgumentsLoaded != null)
                {
                    ArgumentsLoaded(this, EventArgs.Empty);
                }

                OnPropertyChanged("Header");
                OnPropertyChanged("Formula");
                OnPropertyChanged("ShowCompositeWarning");
                OnPropertyChanged("ShowCompositeNoInputsWarning");
            }
        }

        /// <summary>
        /// True only for a composite with no displayed arguments; ShowCompositeWarning covers
        /// composites that have some, so at most one of the two is true and both are false for a
        /// single formula.
        /// </summary>
        public bool ShowCompositeNoInputsWarning
        {
            get
            {
                return Formula != null && Formula is FormulaInstanceArgumentsComposite && Formula.DisplayArguments.Count == 0;
            }
        }

        public bool ShowCompositeWarning
        {
            get
            {
                return Formula != null && Formula is FormulaInstanceArgumentsComposite && Formula.DisplayArguments.Count > 0;
            }
        }

        /// <summary>
        /// The resource header followed by the formula names; for names "Sales" and "Price" the
        /// result is the header plus " - Sales, Price", and with no formula or no names it is the
        /// header alone.
        /// </summary>
        public string Header
        {
            get
            {
                var result = Res.FormulaArgumentsHeader;

                if (Formula != null)
                {
                    for (var i = 0; i < Formula.Names.Count; i++)
                    {
                        if (i == 0)
                        {
                            result += " - ";
                        }
                        else
                        {
                            result += ", ";
                        }

                        result += Formula.Names[i];
                    }
                }

                return result;
            }
        }

        #region commands

        private ICommand _resetArgumentsDefaultCommand;
        public ICommand ResetArgumentsDefaultCommand
        {
            get
            {
                // Each command is created on first access and the same instance is returned
                // afterwards.
                return _resetArgumentsDefaultCommand
                    ?? (_resetArgumentsDefaultCommand = new RelayCommand((o) => { ResetArgumentDefaults(); }));
            }
        }

        private ICommand _variableArgumentFunctionCommand;
        public ICommand VariableArgumentFunctionCommand
        {
            get
            {
                return _variableArgumentFunctionCommand
                    ?? (_variableArgumentFunctionCommand = new RelayCommand((o) =>
                    {
                        // Parameters that are not value event args are dropped; the event is
                        // raised with the command parameter as sender rather than this view model.
                        var eArgs = o as ArgumentInstanceValueEventArgs;
                        //pass both the ArgumentInstance and the value to the hander since this is multiple values passed, for example VARIABLE_NUMBER_LIST_ARG
                        if (VariableArgFunctionSelected != null && eArgs != null)
                        {
                            VariableArgFunctionSelected(o, eArgs);
                        }
                    }));
            }
        }

        private ICommand _selectFunctionCommand;
        public ICommand SelectFunctionCommand
        {
            get
            {
                return _selectFunctionCommand
                    ?? (_selectFunctionCommand = new RelayCommand((o) =>
                    {
                        // Only ArgumentInstanceViewModel parameters raise FunctionSelected; the
                        // event is sent with this view model as sender.
                        var argumentInstance = o as ArgumentInstanceViewModel;
                        if (FunctionSelected != null && argumentInstance != null)
                        {
                            FunctionSelected(this, new ArgumentInstanceEventArgs(argumentInstance));
                        }
                    }));
            }
        }

        private ICommand _apwReferenceChangeCommand;
        public ICommand ApwReferenceChangedCommand
        {
            get
            {
                return _apwReferenceChangeCommand
                    ?? (_apwReferenceChangeCommand = new RelayCommand((o) =>
                    {
                        if (ApwReferenceChanged != null)
                        {
                            // The `as` cast means a parameter of any other type produces event
                            // args that carry null.
                            ApwReferenceChanged(this, new ApwReferenceChangedEventArgs(o as ReferenceUpdateInformation));
                        }
                    }));
            }
        }

        #endregion

        public FormulaArgumentsViewModel()
            : base()
        { }

        protected override void OnDispose()
        {
            // Going through the setter raises the change notifications before the base class
            // disposes.
            this.Formula = null;
            base.OnDispose();
        }

        /// <summary>
        /// By the time the public overload calls this, Formula is already null, so this
        /// ClearFormula call does nothing there.
        /// </summary>
        private void SetFormula(FormulaInstanceViewModel vm)
        {
            ClearFormula();
            this.Formula = vm;
        }

        /// <summary>
        /// A single formula is shown as its own view model, and a selection with more than one
        /// formula becomes a composite; in any other case Formula stays null after the clear.
        /// </summary>
        public void SetFormula(FormulaInstanceSelection formulaInstanceSelection)
        {
            ClearFormula();

            if (formulaInstanceSelection.IsSingleFormula)
            {
                SetFormula(formulaInstanceSelection.GetSingleFormla());
            }
            else if (formulaInstanceSelection.Count > 1)
            {
                this.Formula = new FormulaInstanceArgumentsComposite(formulaInstanceSelection);
            }
        }

        public void ClearFormula()
        {
            if (this.Formula == null)
            {
                return;
            }

            // Only formulas whose DisposeWhenDone is true are disposed here.
            if (this.Formula.DisposeWhenDone == true)
            {
                this.Formula.Dispose();
            }

            this.Formula = null;
        }

        private void ResetArgumentDefaults()
        {
            // With no formula set, the reset command does nothing.
            if (this.Formula != null)
            {
                this.Formula.UseDefaultArguments();
            }
        }
    }
}
