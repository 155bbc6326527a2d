using System.Collections.Generic;
using System.Linq;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Tells the parsed codes that the formula service knows from those it does not
    /// (FormulaFactory.Validate, cached per code), and trims a multiple selection to the codes
    /// that may stand in one.
    /// </summary>
    public static class FqlCodeBlockValidator
    {
        /// <summary>
        /// A named code is valid when the service knows it, invalid when it is unknown and called
        /// with parentheses; a bare unknown name (an identifier, a number) is neither.
        /// </summary>
        public static void Validate(List<FqlCodeBlock> codeBlocks, bool isScreening)
        {
            var named = codeBlocks.Where(block => block.HasName).ToList();
            List<bool> validity = FormulaFactory.Validate(named.Select(block => block.Name).ToList(), isScreening);
            for (int i = 0; i < named.Count; i++)
            {
                named[i].ValidFqlCode = validity[i];
                named[i].InvalidFqlCode = !validity[i] && named[i].HasParenthesis;
            }
        }

        /// <summary>
        /// With more than one code, those whose formula is not for multiple selection
        /// (SkipOnMultiSelection) are dropped.
        /// </summary>
        public static void LimitCodesForMultiSelection(List<FqlCodeBlock> codeBlocks, bool isScreening)
        {
            if (codeBlocks.Count <= 1)
            {
                return;
            }

            codeBlocks.RemoveAll(block => block.HasName && FormulaFactory.GetFormula(block.Name, isScreening, true).SkipOnMultiSelection);
        }
    }
}
