/*
 * Plain result shape built by WidgetController.GetOutput. It holds a validity flag, one Formula
 * per non-empty output area together with the FQL codes that area contains and their argument
 * values, and the identifiers. Every constructor creates empty lists, so a consumer can iterate
 * them without null checks.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.Widgets
{
    public class Output
    {
        /// <summary>
        /// False when the mode's CanOutput check fails. Formulas is then empty, but Identifiers is
        /// still filled.
        /// </summary>
        public bool IsValid { get; set; }

        public List<Formula> Formulas { get; set; }
        public List<Identifier> Identifiers { get; set; }

        public Output()
        {
            Formulas = new List<Formula>();
            Identifiers = new List<Identifier>();
        }

        public class Formula
        {
            public Formula()
            {
                FqlCodes = new List<FqlCode>();
            }

            /// <summary>
            /// Text of the first cell of one generated output area; empty areas never produce a
            /// Formula.
            /// </summary>
            public string FullOutput { get; set; }
            public string CustomFormulaName { get; set; }
            public string CustomFormulaDescription { get; set; }
            /// <summary>
            /// Only code blocks whose full text occurs inside FullOutput are listed here.
            /// </summary>
            public List<FqlCode> FqlCodes { get; set; }
        }

        public class FqlCode
        {
            public FqlCode()
            {
                Arguments = new List<Argument>();
                DisplayArguments = new List<Argument>();
            }

            public string Name { get; set; }
            public string Description { get; set; }
            /// <summary>
            /// The code block's full text, which is the substring matched against FullOutput.
            /// </summary>
            public string Output { get; set; }
            public List<Argument> Arguments { get; set; }
            public List<Argument> DisplayArguments { get; set; }
            public string ExcelFormat { get; set; }
            public string RelativeType { get; set; }
        }

        public class Argument
        {
            public string Label { get; set; }
            public string DisplayValue { get; set; }
            public string OutputValue { get; set; }
            public bool IsDisabled { get; set; }
        }

        public class Identifier
        {
            public string Symbol { get; set; }
            public string Name { get; set; }
            /// <summary>
            /// Empty string unless Options.IsTypeIncludedWithIdentifiers was set.
            /// </summary>
            public string Type { get; set; }
        }
    }
}
