using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class CydaDexNameInterpreter
    {
        /// <summary>
        /// Every mark is a sheet-level Name whose local part starts with this prefix;
        /// IsCydaDexName relies on it.
        /// </summary>
        private const string CydaDexNamePrefix = "_cydadex.";
        /// <summary>
        /// Each address chunk passed to Worksheet.Range must stay under this length, so long
        /// multi-area addresses are split.
        /// </summary>
        private const int CharacterLimit = 255;

        public static Range GetFormulaCellFromName(global::Microsoft.Office.Interop.Excel.Name cydaDexName, Worksheet worksheet)
        {
            try
            {
                if (cydaDexName == null) throw new ArgumentNullException(nameof(cydaDexName));
                if (!IsCydaDexName(cydaDexName)) throw new ArgumentException("Not an _cydadex Name.");
                var ranges = GetRangesFromWorksheetName(cydaDexName, worksheet);
                // Range areas and cells are 1-based in Excel interop; the formula is taken as the
                // first cell of the first area, so the union must keep the formula cell first.
                return ranges[0].Areas.Item(1).Cells[1]; // We are using the assumption that the formula is in the first cell of the Name's first area
            }
            catch (Exception e)
            {
                Log.Debug($"Failed to get CYDADEX formula cell from Name {cydaDexName?.Name}.", e);
                return null;
            }
        }

        public static Range GetCydaDexNameRange(Range formulaCell, List<OutputBlockAndOffsets> tableBody)
        {
            Range nameRange = null;
            try
            {
                if (formulaCell == null) throw new ArgumentNullException(nameof(formulaCell));
                // Only a cell whose formula contains "=CYDADEX" can anchor a mark; any failure is
                // logged and null returned instead of throwing.
                if (!formulaCell.HasFormula || !formulaCell.Formula.Contains("=CYDADEX"))
                    throw new ArgumentException(
                        $"Cell {formulaCell.get_Address()} does not have an =CYDADEX formula.");

                var outputRange = UnionOutputRanges(tableBody);
                if (outputRange == null) throw new ArgumentException("Table output range is null.");
                // Formula cell is unioned first so GetFormulaCellFromName can later read it back
                // as the first cell.
                nameRange = formulaCell.Application.Union(formulaCell, outputRange);
            }
            catch (Exception e)
            {
                Log.Error("Failed to get Range for an _cydadex Name.", e);
            }
            return nameRange;
        }

        public static string GenerateCydaDexNameName()
        {
            // Hyphens are removed from the GUID, e.g. "_cydadex.3f2a...9c", so the Name text has
            // only letters, digits, dot and underscore.
            return (CydaDexNamePrefix + Guid.NewGuid()).Replace("-", "");
        }

        public static bool IsCydaDexName(global::Microsoft.Office.Interop.Excel.Name name)
        {
            // Sheet-level Names read as "Sheet1!_cydadex.xxx"; workbook-level Names have no "!"
            // and are never treated as marks.
            return name.Name.Contains("!") && name.Name.Substring(name.Name.LastIndexOf('!') + 1).StartsWith(CydaDexNamePrefix);
        }

        /// <summary>
        /// Returns null for an empty list, which GetCydaDexNameRange reports as a missing output
        /// range.
        /// </summary>
        private static Range UnionOutputRanges(List<OutputBlockAndOffsets> outputBlocks)
        {
            Range unionedOutputRange = null;
            foreach (var block in outputBlocks)
            {
                if (unionedOutputRange == null)
                    unionedOutputRange = block.OutputRange;
                else
                    unionedOutputRange = unionedOutputRange.Application.Union(unionedOutputRange, block.OutputRange);
            }
            return unionedOutputRange;
        }

        public static global::Microsoft.Office.Interop.Excel.Name GetCydaDexName(Range range)
        {
            var cydaDexNames = range.Worksheet.Names.Cast<global::Microsoft.Office.Interop.Excel.Name>().Where(
                    filteredName => IsCydaDexName(filteredName)).ToList();
            if (cydaDexNames.Count > 0)
            {
                foreach (var possibleCydaDexName in cydaDexNames)
                {
                    foreach (var nameRange in GetRangesFromWorksheetName(possibleCydaDexName, range.Worksheet))
                    {
                        // Intersect returns null when the ranges do not overlap, so any shared
                        // cell is enough to match.
                        if (range.Application.Intersect(range, nameRange) != null)
                        {
                            return possibleCydaDexName;
                        }
                    }
                }
            }
            return null;
        }

        public static List<Range> GetRangesFromWorksheetName(global::Microsoft.Office.Interop.Excel.Name name, Worksheet worksheet)
        {
            // dynamic is not needed for iteration here; each item is cast to string in the
            // foreach.
            dynamic addresses = CydaDexNameInterpreter.SplitWorksheetNameAddress(name.RefersTo);
            var ranges = new List<Range>();
            foreach (string address in addresses)
            {
                Range r = worksheet.Range[address];
                ranges.Add(r);
            }
            return ranges;
        }

        public static List<string> SplitWorksheetNameAddress(string address)
        {
            // Strips absolute markers, sheet prefixes and #REF! pieces, e.g.
            // "=Sheet1!$A$1,Sheet1!$B$2:$C$5" becomes "A1,B2:C5".
            address = address.Replace("$", "");
            address = Regex.Replace(address, "('[^']')", "");
            address = Regex.Replace(address, "(=[^!]+!)", "");
            address = Regex.Replace(address, "(,[^!]+!)", ",");
            address = Regex.Replace(address, "#REF!,", "");
            address = Regex.Replace(address, "#REF!", "");
            address = address.TrimEnd(',');

            var addresses = new List<string>();
            try
            {
                // Cuts at the last comma before the limit so no area is split across two chunks;
                // an area alone over the limit aborts the split.
                while(address.Length > 0)
                {
                    if (address.Length < CharacterLimit)
                    {
                        // Address is not longer than Excel's character limit. We're done.
                        addresses.Add(address);
                        break;
                    }
                    else
                    {
                        // Address is longer than Excel's character limit.
                        // Substring to the last full range we can. Keep the rest in address for next iteration.
                        string partialAddressString = address.Substring(0, CharacterLimit);
                        int lastIndex = partialAddressString.LastIndexOf(',');
                        if (lastIndex == -1)
                            throw new InvalidOperationException("Encountered an Area exceeding 255 characters.");
                        string fullPartialAddress = partialAddressString.Substring(0, lastIndex);
                        addresses.Add(fullPartialAddress);
                        address = address.Substring(lastIndex + 1);
                    }
                }
            }
            catch (Exception e)
            {
                Log.Error("Failed to split Name address into Range addresses:", e);
                // On failure an empty list is returned, so callers see no ranges rather than an
                // exception.
                return new List<string>();
            }
            return addresses;
        }
    }
}
