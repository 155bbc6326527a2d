using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Documents;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// The base for formula modes.
    /// </summary>
    /// <seealso cref="ICodeParser" />
    /// <seealso cref="IOutputGenerator" />
    public abstract class ModeBase : INotifyPropertyChanged, ICodeParser, IOutputGenerator
    {
        /// <summary>
        /// The reference type associated with the mode.
        /// </summary>
        public enum ReferenceTypes
        {
            /// <summary>
            /// None.
            /// </summary>
            None,

            /// <summary>
            /// Cell.
            /// </summary>
            Cell,

            /// <summary>
            /// APW.
            /// </summary>
            Apw
        }

        /// <summary>
        /// The backend source that will be used.
        /// </summary>
        public enum SourceTypes
        {
            /// <summary>
            /// Fql.
            /// </summary>
            Fql,
            
            /// <summary>
            /// Screening.
            /// </summary>
            Screening
        }

        /// <inheritdoc/>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <inheritdoc/>
        public abstract string ShortName { get; }

        /// <inheritdoc/>
        public abstract string LongName { get; }

        /// <inheritdoc/>
        public abstract string UsageName { get; }

        /// <inheritdoc/>
        public abstract void GetPrefixAndSuffix(OptionsViewModel optionsViewModel, string identifier, string fql, out string prefix, out string suffix);

        /// <inheritdoc/>
        public abstract FormulaListServiceArgs.InsertModeEnum FormulaListMode { get; }

        /// <inheritdoc/>
        public abstract SourceTypes SourceType { get; }

        /// <inheritdoc/>
        public abstract bool ParseTextRange(TextRange textRange, out TextRange eqFdsPrefix, out TextRange fqlPortion, out TextRange eqFdsSuffix, out List<TextRange> hiddenPortions);

        /// <inheritdoc/>
        public virtual ReferenceTypes ReferenceType
        {
            get { return ReferenceTypes.None; }
        }

        /// <summary>
        /// Gets a value indicating whether we can reference.
        /// </summary>
        public bool CanReference
        {
            // True for Cell and Apw; GetReferenceExpression returns null in the None case.
            get { return this.ReferenceType != ReferenceTypes.None; }
        }

        /// <summary>
        /// Gets an IReferenceExpression for the current mode.
        /// </summary>
        /// <returns>Gets the reference expression.</returns>
        public IReferenceExpression GetReferenceExpression()
        {
            if (this.ReferenceType == ReferenceTypes.Cell)
            {
                return new SingleCellReferenceExpression();
            }
            else if (this.ReferenceType == ReferenceTypes.Apw)
            {
                return new ApwReferenceExpression();
            }

            return null;
        }

        /// <inheritdoc/>
        public virtual bool IsExcelEscaped
        {
            get
            {
                return false;
            }
        }

        /// <inheritdoc/>
        public virtual bool IsActiveFieldEscaped
        {
            get
            {
                return false;
            }
        }

        /// <inheritdoc/>
        public virtual bool AllowRealTimeCodes
        {
            get
            {
                return false;
            }
        }

        /// <inheritdoc/>
        public virtual bool SupportsIdentifiers
        {
            get
            {
                return false;
            }
        }

        /// <inheritdoc/>
        public virtual bool SupportsDatesAndHeaders
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true if the mode is a screening mode or false otherwise.
        /// </summary>
        public bool IsScreening => this.SourceType == SourceTypes.Screening;

        /// <inheritdoc/>
        public virtual bool CanOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, out string message)
        {
            message = string.Empty;
            
            // An invalid formula fails with an empty message, unlike the other cases.
            if (formulaProvider.IsValid == false)
            {
                return false;
            }

            if (formulaProvider.ContainsOutput == false)
            {
                message = Properties.Resources.ModeBaseNoOutputMsg;
                return false;
            }

            // A formula still holding a select placeholder cannot be written out.
            if (formulaProvider.OutputContainsSelectFormula)
            {
                message = Properties.Resources.ModeBaseIncompleteMsg;
                return false;
            }

            return true;
        }
    }
}
