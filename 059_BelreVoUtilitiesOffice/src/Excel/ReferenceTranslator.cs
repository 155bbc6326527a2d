using BelreVo.Utilities.Atlas;
using Microsoft.Office.Interop.Excel;
using System;
using System.Text.RegularExpressions;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// A helper class to dynamically evaluate cell references
    /// </summary>
    /// <example>
    /// d = 5
    /// c = 10
    /// Formula: =MAX(d,#REF(-1,0)) becomes
    /// = MAX(d, c) after evaulation
    /// In other words, #REF(-1,0) tells to translate and take
    /// the cell reference above (-1). With respect to current
    /// cell, take 0 offset, i.e., stay on the same COLUMN as your current cell
    /// and take the value of the cell
    /// 
    /// If you have more cells like a range, then the reference can be
    /// =SUM(c:#REF(-4,0))
    /// Here range defined from your current cell to 4 cells above in the same column
    /// 
    /// #REF(-1,-1) means 1 row above and 1 column to the left
    /// </example>
    public static class ReferenceTranslator
    {
        /// <summary>
        /// The pattern matches only signed integers with no spaces, e.g. "#REF(-1,0)"; the match
        /// ignores case. Tokens that differ from this are left unchanged.
        /// </summary>
        private static Regex _refRegex = new Regex(@"#REF\((?<row>-?\d+),(?<col>-?\d+)\)", RegexOptions.IgnoreCase | RegexOptions.Compiled);

        /// <summary>
        /// Translates all references within a formula to valid excel formula
        /// </summary>
        /// <param name="formula">Original Formula</param>
        /// <param name="originCell">The origin</param>
        /// <returns>Translated Formula</returns>
        public static string TranslateReferences(string formula, Range originCell)
        {
            try
            {
                // Each token is replaced with an address relative to originCell, so the same
                // formula gives different addresses at different origins.
                return _refRegex.Replace(formula, match => TranslateReference(match, originCell));
            }
            catch (Exception e)
            {
                Log.Error("Unable to translate references in " + formula, e);
                // If translation fails, the untranslated formula comes back and still holds its
                // #REF tokens.
                return formula;
            }
        }


        private static string TranslateReference(Match match, Range originCell)
        {
            try
            {
                GroupCollection groups = match.Groups;
                // The offsets are passed on as the captured strings, not parsed integers; COM
                // converts them to row and column counts.
                string rowGroup = groups["row"].Value;
                string colGroup = groups["col"].Value;

                // Evaluate the reference address based on current excel selection cell using the reference offset

                return originCell.get_Offset(rowGroup, colGroup).get_Address(false, false);
            }
            catch (Exception e)
            {
                Log.Error("Unable to evaluate reference", e);
                // This makes a single bad reference, such as one offset above row 1, blank out
                // just that token instead of failing the whole formula.
                return ""; // by returning "", basically the formula will evaluate to 0 ... which is what it would be if the reference is invalid (after error)
            }
        }
    }
}
