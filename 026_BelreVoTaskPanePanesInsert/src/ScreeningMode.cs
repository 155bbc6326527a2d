/*
 * Screening variant of SimpleMode whose prefix is ^% and which reports the Screening list mode and
 * source type. It adds a percent-code lookup against a shared static list. When parsing cell text
 * whose formula part starts with '%', it marks one prefix character as hidden.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System.Collections.Generic;
using System.Windows.Documents;
using System.Windows;
using BelreVo.TaskPane.FuelService.Services;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class ScreeningMode : SimpleMode
    {
        public override string ShortName
        {
            get { return "^%"; }
        }

        public override string LongName
        {
            get { return Properties.Resources.Screening; }
        }

        public override string UsageName
        {
            get
            {
                return Properties.Resources.Screening;
            }
        }

        protected override List<string> GetContents(IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel)
        {
            List<string> contents = new List<string>();

            foreach (var fqlOutput in formulaProvider.FqlOutput)
            {
                string content = fqlOutput;

                if (!this.IsPrefixAndSuffixHidden)
                {
                    // A formula already starting with '%' gets only '^', so both "%ABC" and "ABC"
                    // become "^%ABC" rather than "^%%ABC"; the suffix still comes from GetSuffix.
                    content = (content.StartsWith("%") ? "^" : "^%") + content + this.GetSuffix(optionsViewModel);
                }

                contents.Add(content);
            }

            return contents;
        }

        public override FormulaListServiceArgs.InsertModeEnum FormulaListMode
        {
            get
            {
                return FormulaListServiceArgs.InsertModeEnum.Screening;
            }
        }

        public override SourceTypes SourceType
        {
            get
            {
                return SourceTypes.Screening;
            }
        }

        protected override string GetPrefix()
        {
            return "^%";
        }

        public static List<string> PercentCodes { private get; set; }

        /// <summary>
        /// PercentCodes must be assigned before this is called, or the loop throws. The code is
        /// upper-cased and given a leading '%', then compared with StartsWith case-sensitively, so
        /// "abc1" matches an entry "%ABC"; entries must be upper case to match.
        /// </summary>
        public static bool IsPercentCode(string code)
        {
            string codeToCheck = "%" + code.ToUpper();

            foreach (string percentCode in PercentCodes)
            {
                if (codeToCheck.StartsWith(percentCode))
                {
                    return true;
                }
            }

            return false;
        }

        public override bool ParseTextRange(TextRange textRange, out TextRange eqAlvatecPrefix, out TextRange fqlPortion, out TextRange eqAlvatecSuffix, out List<TextRange> hiddenPortions)
        {

            if (!base.ParseTextRange(textRange, out eqAlvatecPrefix, out fqlPortion, out eqAlvatecSuffix, out hiddenPortions))
            {
                return false;
            }
            else
            {
                // SimpleMode's parse always leaves hiddenPortions null; here, when the prefix is
                // shown and the formula part starts with '%', it becomes one range from offset 1
                // to 2 after the prefix start, which in plain text is the second character of
                // "^%".
                if (!this.IsPrefixAndSuffixHidden && fqlPortion != null && fqlPortion.Text.StartsWith("%"))
                {
                    hiddenPortions = new List<TextRange>();

                    if (eqAlvatecPrefix.Start != null)
                    {
                        hiddenPortions.Add(new TextRange(eqAlvatecPrefix.Start.GetPositionAtOffset(1, LogicalDirection.Forward), eqAlvatecPrefix.Start.GetPositionAtOffset(2, LogicalDirection.Forward)));
                    }
                }
                return true;
            }
        }
    }
}
