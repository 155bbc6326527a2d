/*
 * Base for insert modes whose cell text is a prefix, the formula and a suffix, with subclasses
 * supplying these through GetPrefix and GetSuffix. GenerateExcelOutput lays out one cell per
 * formula in a row or a column, and ParseTextRange does the reverse, splitting a text range into
 * prefix, formula and suffix ranges. IsPrefixAndSuffixHidden switches both directions to the bare
 * formula.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows.Documents;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    public abstract class SimpleMode : ExcelModeBase
    {
        public SimpleMode()
        {
            IsPrefixAndSuffixHidden = false;
        }

        /// <summary>
        /// False by default; when true, output omits prefix and suffix and parsing expects text
        /// without them.
        /// </summary>
        public bool IsPrefixAndSuffixHidden { get; set; }

        protected virtual string GetPrefix()
        {
            return "";
        }

        protected virtual string GetSuffix(OptionsViewModel options)
        {
            return "";
        }

        /// <summary>
        /// identifier and fql do not affect the result, and hidden mode gives two empty strings.
        /// </summary>
        public override void GetPrefixAndSuffix(OptionsViewModel optionsViewModel, string identifier, string fql, out string prefix, out string suffix)
        {
            if (IsPrefixAndSuffixHidden)
            {
                prefix = "";
                suffix = "";
                return;
            }

            prefix = GetPrefix();
            suffix = GetSuffix(optionsViewModel);
        }

        /// <summary>
        /// Cells start at row 0, column 0 and advance one step per formula: three formulas in
        /// horizontal layout go to (0,0), (0,1) and (0,2), otherwise down column 0. When the
        /// decimal setting is on, the same number format goes on every cell.
        /// </summary>
        public override IExcelOutputRange GenerateExcelOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel)
        {
            List<string> contents = GetContents(formulaProvider, optionsViewModel);
            int column = 0;
            int row = 0;
            IExcelOutputRange outputRange = new ExcelOutputRange();

            foreach (string content in contents)
            {
                IExcelOutputArea outputArea = new ExcelOutputArea(row, column, content);
                if (SidebarSettings.DecimalFormat.Value)
                {
                    outputArea.NumberFormat = "#,##0.00";
                }

                // lay the formulas out across or down depending on the layout option
                if (optionsViewModel.HorizontalLayout)
                {
                    column++;
                }
                else
                {
                    row++;
                }

                outputRange.AddCellBlock(outputArea);
            }

            return outputRange;
        }

        protected virtual List<string> GetContents(IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel)
        {
            List<string> contents = new List<string>();

            foreach (string fqlOutput in formulaProvider.FqlOutput)
            {
                string content = fqlOutput;

                if (!IsPrefixAndSuffixHidden)
                {
                    content = GetPrefix() + content + GetSuffix(optionsViewModel);
                }

                contents.Add(content);
            }

            return contents;
        }

        public override bool ParseTextRange(TextRange textRange, out TextRange eqAlvatecPrefix, out TextRange fqlPortion, out TextRange eqAlvatecSuffix, out List<TextRange> hiddenPortions)
        {
            eqAlvatecPrefix = null;
            fqlPortion = null;
            eqAlvatecSuffix = null;
            hiddenPortions = null;

            if (textRange == null)
            {
                return false;
            }

            TextPointer fqlStart = null;
            TextPointer fqlEnd = null;
            string prefix = "";
            string text = textRange.Text;

            if (!IsPrefixAndSuffixHidden)
            {
                prefix = GetPrefix();
                // With the prefix shown, the text must be optional whitespace, the prefix, then at
                // least one non-space character; anything else is rejected before the formula is
                // parsed.
                Regex regex = new Regex(@"^(\s*)\" + prefix + @"[^\s](.*)(\s*)$", RegexOptions.IgnoreCase);
                if (!regex.Match(text).Success)
                {
                    return false;
                }
            }

            string formulaText = textRange.Text;
            if (IsPrefixAndSuffixHidden)
            {
                // In hidden mode the prefix is added only for ExcelOutputFormula's parse; offsets
                // still start at 0, because the range itself holds no prefix.
                formulaText = GetPrefix() + formulaText;
            }

            ExcelOutputFormula outputFormula = new ExcelOutputFormula(formulaText);
            if (!outputFormula.IsValid)
            {
                return false;
            }

            int startOffset = 0;
            int fqlLength = outputFormula.Fql.Length;
            if (!IsPrefixAndSuffixHidden)
            {
                // The formula starts right after the first prefix occurrence: for "  ^%ABC" with
                // prefix "^%" that is 2 + 2 = 4, and its length comes from the parsed Fql.
                startOffset = text.IndexOf(prefix) + GetPrefix().Length;
            }

            fqlStart = textRange.Start.GetPositionAtOffset(startOffset, LogicalDirection.Forward);
            fqlEnd = textRange.Start.GetPositionAtOffset(startOffset + fqlLength, LogicalDirection.Forward);
            // GetPositionAtOffset gives null past the end of the content; as on every false
            // return, all four out values then stay null.
            if (fqlStart == null || fqlEnd == null)
            {
                return false;
            }

            // The prefix range runs from the very start, so it includes any leading whitespace,
            // and the suffix range takes everything after the formula.
            eqAlvatecPrefix = new TextRange(textRange.Start, fqlStart);
            fqlPortion = new TextRange(fqlStart, fqlEnd);
            eqAlvatecSuffix = new TextRange(fqlEnd, textRange.End);
            return true;
        }
    }
}
