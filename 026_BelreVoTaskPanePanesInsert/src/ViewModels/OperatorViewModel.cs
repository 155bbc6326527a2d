/*
 * Describes one operator a user can add to the formula workspace: its symbol, a description,
 * whether it applies only to FQL, and a command that adds the symbol to the workspace given at
 * construction.
 */
using BelreVo.Utilities.Atlas;
using System.Windows.Input;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels 
{
    public class OperatorViewModel
    {
        private readonly FormulaWorkspaceViewModel _context;
        private ICommand _addOperatorCommand;

        public string Description { get; set; }

        public string Operator { get; set; }

        /// <summary>
        /// For example, operator "+" with description "Add" gives "+ (Add)".
        /// </summary>
        public string Header => Operator + " (" + Description + ")";

        public bool IsFqlOnly { get; set; }

        // For legacy purposes, the insert operator is included
        // in this model for the time being 
        public ICommand AddOperatorCommand => _addOperatorCommand ?? (_addOperatorCommand =
            new RelayCommand(o => _context.AddOperator(Operator)));

        public OperatorViewModel(FormulaWorkspaceViewModel context, string op,
            string description, bool isFqlOnly)
        {
            this._context = context;
            Operator = op;
            Description = description;
            IsFqlOnly = isFqlOnly;
        }
    }
}
