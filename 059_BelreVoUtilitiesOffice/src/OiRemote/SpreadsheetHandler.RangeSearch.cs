/*
 * Decides whether one Excel cell matches a search term by testing its raw value, formula,
 * displayed text, comment and hyperlinks in that order, passing each to TextMatches with the same
 * options. The first match returns true. Any exception while reading the cell is logged at debug
 * level and treated as no match.
 */
using Microsoft.Office.Interop.Excel;
using System;
using System.Xml.XPath;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    public partial class SpreadsheetHandler
    {
        #region Search

        /// <summary>
        /// Returns true if the cell contains the search term, false otherwise.
        /// </summary>
        private bool CellMatchesSearch(Microsoft.Office.Interop.Excel.Range cell, string searchTerm, bool matchCase, bool matchEntireCellContents)
        {
            try
            {
                // Value2 holds the raw value without number formatting, so a date or number may
                // read differently here than in the displayed Text checked below.
                if (cell.Value2 != null && TextMatches(cell.Value2.ToString(), searchTerm, matchCase, matchEntireCellContents)) return true;
                if (cell.Formula != null && TextMatches(cell.Formula, searchTerm, matchCase, matchEntireCellContents)) return true;
                if (cell.Text != null && TextMatches(cell.Text, searchTerm, matchCase, matchEntireCellContents)) return true;
                // The empty check skips comments with no text, and Text() is then read again for
                // the comparison.
                if (cell.Comment != null && !String.IsNullOrEmpty(cell.Comment.Text()) && TextMatches(cell.Comment.Text(), searchTerm, matchCase, matchEntireCellContents)) return true;

                if (cell.Hyperlinks != null && cell.Hyperlinks.Count > 0)
                {
                    foreach (Microsoft.Office.Interop.Excel.Hyperlink hyperlink in cell.Hyperlinks)
                    {
                        // A hyperlink matches if either its display text or its address matches.
                        if ((hyperlink.TextToDisplay != null && TextMatches(hyperlink.TextToDisplay, searchTerm, matchCase, matchEntireCellContents)) ||
                            (hyperlink.Address != null && TextMatches(hyperlink.Address, searchTerm, matchCase, matchEntireCellContents))) return true;
                    }
                }

                return false;
            }
            catch (Exception ex)
            {
                // Differing Excel configurations throw errors when accessing comments/hyperlinks sometimes - so we catch and log, rather than failing the search 
                OfficeLogger.Debug("Unable to read cell properties during search: " + ex.Message);
                // One try covers every check, so an exception at any step also skips the
                // properties not yet tested.
                return false;
            }
        }

        #endregion

    }
}
