/*
 * Collects the cell references found in a set of formulas and maps each one, as it appears
 * concatenated into a string formula, to its current escaped reference text. SetFormulas must be
 * called first; it replaces any earlier references. GetReplacementDictionary then builds the
 * mapping from what was collected. Errors are logged and leave a partial or empty result rather
 * than throwing.
 */
using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.Excel;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Lib.Excel
{
    /// <summary>
    /// This class exclusively handles and updates cell references being passed into solutions.
    /// </summary>
    public class ExcelRangeTracker
    {
        #region Helper class

        private class RangeInfo
        {
            public string StringAddress { get; set; }
            public SingleCellReferenceExpression SingleCellReferenceExpression { get; set; }
        }

        #endregion Helper Class

        /// <summary>
        /// Filled in token order, and repeated addresses are kept as separate entries.
        /// </summary>
        private readonly List<RangeInfo> _rangeInfos;

        public ExcelRangeTracker()
        {
            _rangeInfos = new List<RangeInfo>();
        }

        private void SetFormula(string formula)
        {
            try
            {
                foreach (var token in new ExcelFormula(formula))
                {
                    if (token.Subtype == ExcelFormulaTokenSubtype.Range)
                    {
                        var address = token.Value;
                        try
                        {
                            var rr = new SingleCellReferenceExpression();
                            // The address is parsed as a formula of its own. Tokens that fail to
                            // parse or are not references are skipped without logging.
                            rr.SetExpression("=" + address);
                            if (rr.IsReference)
                            {
                                _rangeInfos.Add(new RangeInfo
                                                {
                                                    StringAddress = address,
                                                    SingleCellReferenceExpression = rr
                                                });
                            }
                        }
                        catch (Exception)
                        {}
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error("Error setting formula " + formula, e);
            }
        }

        public void SetFormulas(List<string> formula)
        {
            try
            {
                // Cleared first, so each call replaces the references from the previous call.
                _rangeInfos.Clear();
                foreach (var form in formula)
                {
                    SetFormula(form);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public Dictionary<string, string> GetReplacementDictionary()
        {
            try
            {
                var retDict = new Dictionary<string, string>();
                foreach (var rangeInfo in _rangeInfos)
                {
                    // The key is the reference as spliced into a string formula. Example: address
                    // A1 gives the key "&A1&" wrapped in quote characters.
                    var formulaRangeAddressForSearch = $"\"&{rangeInfo.StringAddress}&\"";

                    if (rangeInfo.SingleCellReferenceExpression.IsValid)
                    {
                        string correctAddressValue =
                            rangeInfo.SingleCellReferenceExpression.EscapedExpression;

                        // Skipped when the escaped text equals the key; when a key repeats, the
                        // first valid entry wins.
                        if (formulaRangeAddressForSearch != correctAddressValue && !retDict.ContainsKey(formulaRangeAddressForSearch))
                        {
                            retDict.Add(formulaRangeAddressForSearch, correctAddressValue);
                        }
                    }
                    else
                    {
                        // An invalid reference drops any earlier entry for the same key, and a
                        // later valid reference can add it back.
                        retDict.Remove(formulaRangeAddressForSearch);
                    }
                }
                return retDict;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return new Dictionary<string, string>();
            }
        }
    }
}
