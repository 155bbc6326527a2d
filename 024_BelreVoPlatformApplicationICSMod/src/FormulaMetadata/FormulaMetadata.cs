using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata
{
    /// <summary>
    /// A container class for formula metadata
    /// </summary>
    [System.Serializable]
    public class FormulaMetadata
    {
        /// <summary>
        /// the base formula , a ReadOnly property
        /// </summary>
        private readonly string _formula;

        /// <summary>
        /// the formula that contains transformations, a ReadOnly property
        /// </summary>
        private readonly string _formulaWithTransformations;

        /// <summary>
        /// the relative formula, no transformations, a ReadOnly property
        /// </summary>
        private readonly string _relativeBaseFormula;

        /// <summary>
        /// a bool indicating if the formula contains plotmode, a ReadOnly property
        /// </summary>
        private readonly bool _hasPlotMode;

        /// <summary>
        /// A getter for the formula
        /// </summary>
        public string Formula => _formula;

        /// <summary>
        /// A getter for the formula with transformations
        /// </summary>
        public string FormulaWithTransformations => _formulaWithTransformations;

        /// <summary>
        /// A getter for the relative formula
        /// </summary>
        public string RelativeBaseFormula => _relativeBaseFormula;

        /// <summary>
        /// A getter indicating that the formula has plotmode
        /// </summary>
        public bool HasPlotMode => _hasPlotMode;

        /// <summary>
        ///  default no arg constructor
        /// </summary>
        public FormulaMetadata() : this(string.Empty, string.Empty, string.Empty, false)
        {
        }

        /// <summary>
        /// FormulaMetadata Class Constructor
        /// </summary>
        /// <param name="formula">the formula of the metadata, MUST NOT BE NULL</param>
        /// <param name="formulaWithTransformations">the transformed formula of the metadata, MUST NOT BE NULL</param>
        /// <param name="relativeBaseFormula">the relative_base_formula , MUST NOT BE NULL</param>
        /// <param name="containsPlotMode">a bool indicating if the formula contains plotmode</param>
        public FormulaMetadata(string formula, string
            formulaWithTransformations, string relativeBaseFormula, bool containsPlotMode)
        {
            // Callers must pass non-null strings; empty strings are allowed and treated below.
            Contract.Requires(formula != null);
            Contract.Requires(formulaWithTransformations != null);
            Contract.Requires(relativeBaseFormula != null);
            _formula = formula;
            // An empty transformed formula means no transformations: both derived formulas fall
            // back to the base formula, and any relativeBaseFormula passed in is ignored. Example:
            // ("F", "", "R", false) gives FormulaWithTransformations "F" and RelativeBaseFormula
            // "F".
            if (string.IsNullOrEmpty(formulaWithTransformations))
            {
                _formulaWithTransformations = _formula;
                _relativeBaseFormula = _formula;
            }
            else
            {
                _formulaWithTransformations = formulaWithTransformations;
                _relativeBaseFormula = relativeBaseFormula;
            }
            // Plot mode is stored as given in both branches.
            _hasPlotMode = containsPlotMode;
        }
    }
}
