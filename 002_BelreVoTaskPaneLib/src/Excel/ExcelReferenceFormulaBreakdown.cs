/*
 * Splits a parsed Excel formula into reference and text tokens for the shared breakdown logic,
 * keeping their order and dropping every other token. References are marked off inside a string
 * with the concatenation pieces "& and &", which close the literal, join the reference and reopen
 * the literal.
 */
namespace BelreVo.TaskPane.Lib.Excel
{
    using System.Collections.Generic;
    using BelreVo.Utilities.Office.Excel;

    public class ExcelReferenceFormulaBreakdown : ReferenceFormulaBreakdownBase
    {
        public override string ReferenceOpen => "\"&";

        public override string ReferenceClose => "&\"";

        public override bool IsInvalidReferenceValueSetToReferenceName => true;

        public ExcelReferenceFormulaBreakdown(ExcelFormula formula)
        {
            ReferenceTokens = new List<ReferenceToken>();
            foreach (var token in formula)
            {
                if (token.Subtype == ExcelFormulaTokenSubtype.Range)
                {
                    ReferenceTokens.Add(ReferenceToken.NewReferenceToken(token.Value, token.Tag));
                }
                else if (token.Subtype == ExcelFormulaTokenSubtype.Text)
                {
                    ReferenceTokens.Add(ReferenceToken.NewTextToken(token.Value));
                }
            }
        }
    }
}
