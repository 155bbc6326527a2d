using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Charts = DocumentFormat.OpenXml.Drawing.Charts;

using Log = BelreVo.Utilities.Atlas.Log;

namespace BelreVo.Utilities.Office.OiRemote.Excel
{
    /// <summary>
    /// Static helper that reads a workbook package with the Open XML SDK and marks which of the
    /// given named objects are used anywhere in it.
    /// </summary>
    public class OpenXmlHandler
    {
        /// <summary>
        /// Finds Excel named objects (names and ranges) that are referred to by formulas/names in the workbook using OpenXml
        /// </summary>
        /// <param name="workbookPath">Workbook path</param>
        /// <param name="namedObjects">Named objects (names and ranges) to check against</param>
        /// <exception cref="IOException">Thrown when the specified file path does not exist or cannot be accessed</exception>
        /// <exception cref="DocumentFormat.OpenXml.Packaging.OpenXmlPackageException">Thrown when the workbook file is not a valid Excel file, is corrupted, or is not accessible.</exception>
        public static void FindReferredNamedObjects(
            string workbookPath,
            ExcelNamedObject[] namedObjects
        )
        {
            // Early exit if no Excel names to process
            if (namedObjects == null || namedObjects.Length == 0)
            {
                // Nothing to mark; the file is not even opened, so a missing path raises no error
                // in this case.
                return;
            }

            // Initialize all names as not referred
            foreach (var namedObject in namedObjects)
            {
                // Reset first so a reused array never keeps a stale IsReferred from an earlier
                // scan; later steps only ever set the flag to true.
                namedObject.IsReferred = false;
            }

            // Open the workbook using OpenXml
            using (var fileStream = new FileStream(workbookPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var spreadsheetDoc = SpreadsheetDocument.Open(fileStream, false))
            {
                // A package without a workbook part leaves every object marked as not referred
                // instead of failing.
                var workbookPart = spreadsheetDoc.WorkbookPart;
                if (workbookPart == null)
                    return;

                // Get worksheets
                var sheets = workbookPart.Workbook?.Sheets?.Elements<DocumentFormat.OpenXml.Spreadsheet.Sheet>();
                if (sheets == null) return;

                // Materialised once so sheet positions stay stable for the index map and the
                // parallel scan.
                var sheetList = sheets.ToList();

                // Index both Excel names and ranges
                var namedRangeLookup = namedObjects
                    .GroupBy((nr) => nr.Name, StringComparer.OrdinalIgnoreCase)
                    .ToDictionary((g) => g.Key, g => g.ToList(), StringComparer.OrdinalIgnoreCase);

                //add sheet indexes
                var sheetIndexMap = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
                // Scope values on named objects are compared against these zero-based positions in
                // the Sheets list, with -1 meaning workbook scope. A duplicate sheet name
                // (case-insensitive) keeps the last index.
                for (int i = 0; i < sheetList.Count; i++)
                {
                    var name = sheetList[i].Name?.Value;
                    if (name != null)
                    {
                        sheetIndexMap[name] = i;
                    }
                }

                // The lookup groups objects by name case-insensitively, so a workbook-scoped
                // "Sales" and a sheet-scoped "sales" share one list and are told apart by Scope.
                FindReferredNamedRanges(workbookPart, sheetList, namedRangeLookup, sheetIndexMap);
                return;
            }
        }

        // Method to find referred named ranges
        private static void FindReferredNamedRanges(
            WorkbookPart workbookPart,
            List<DocumentFormat.OpenXml.Spreadsheet.Sheet> sheets,
            Dictionary<string, List<ExcelNamedObject>> namedRangeLookup,
            Dictionary<string, int> sheetIndexMap
        )
        {
            // Caps the scan at four threads once more than two cores exist; with one or two cores
            // it uses that many.
            var parallelOptions = new ParallelOptions
            {
                MaxDegreeOfParallelism = Environment.ProcessorCount > 2 ? 4 : Environment.ProcessorCount
            };

            // Sheets are scanned concurrently and several threads may set IsReferred on the same
            // object; this is tolerated because they only ever write true.
            Parallel.ForEach(sheets, parallelOptions, (sheet) =>
            {
                // A chart sheet's id points at a chartsheet part, which holds no cells or rules,
                // so it is passed over instead of aborting the whole parallel scan.
                if (!(workbookPart.GetPartById(sheet.Id!) is WorksheetPart sheetPart)) return;
                // Parts load from the one package stream, which is not thread-safe, so each load
                // takes the lock; the loaded parts are then scanned in parallel.
                Worksheet worksheet;
                lock (workbookPart) worksheet = sheetPart.Worksheet;
                string sheetName = sheet.Name!.Value!;

                // A sheet whose name is not in the map gets -1, which makes unqualified names fall
                // back to workbook scope only.
                int currentSheetIndex = sheetIndexMap.TryGetValue(
                    sheetName,
                    out int Value
                ) ? Value : -1;

                //Check cell formulas
                foreach (var cell in worksheet.Descendants<Cell>())
                {
                    if (cell.CellFormula?.Text != null)
                    {
                        CheckFormulaForNames(
                            cell.CellFormula.Text,
                            namedRangeLookup,
                            sheetIndexMap,
                            currentSheetIndex
                        );
                    }
                }

                //Check conditional formatting rules
                var conditionalFormattings = worksheet.Descendants<ConditionalFormatting>();
                foreach (var conditionalFormatting in conditionalFormattings)
                {
                    var rules = conditionalFormatting.Descendants<ConditionalFormattingRule>();
                    foreach (var rule in rules)
                    {
                        var formulas = rule.Descendants<Formula>();
                        foreach (var formula in formulas)
                        {
                            if (formula.Text != null)
                            {
                                CheckFormulaForNames(
                                    formula.Text,
                                    namedRangeLookup,
                                    sheetIndexMap,
                                    currentSheetIndex
                                );
                            }
                        }
                    }
                }
                //Check data validation rules
                var dataValidations = worksheet.Descendants<DataValidation>();
                foreach (var dataValidation in dataValidations)
                {
                    if (dataValidation.Formula1?.Text != null)
                    {
                        CheckFormulaForNames(
                            dataValidation.Formula1.Text,
                            namedRangeLookup,
                            sheetIndexMap,
                            currentSheetIndex
                        );
                    }
                    if (dataValidation.Formula2?.Text != null)
                    {
                        CheckFormulaForNames(
                            dataValidation.Formula2.Text,
                            namedRangeLookup,
                            sheetIndexMap,
                            currentSheetIndex
                        );
                    }
                }

                // Check chart references in a lightweight way
                var chartParts = sheetPart.DrawingsPart?.ChartParts ?? Enumerable.Empty<ChartPart>();
                foreach (var chartPart in chartParts)
                {
                    // Only line-chart series are inspected; other chart types in the plot area are
                    // passed over.
                    Charts.Chart chart;
                    lock (workbookPart) chart = chartPart.ChartSpace.Descendants<Charts.Chart>().FirstOrDefault();
                    var seriesList = chart.PlotArea.Elements<Charts.LineChart>().SelectMany(lineChart => lineChart.Elements<Charts.LineChartSeries>());
                    foreach (var series in seriesList)
                    {
                        var values = series.GetFirstChild<Charts.Values>();
                        if (values?.NumberReference?.Formula?.Text != null)
                        {
                            CheckFormulaForNames(
                                values.NumberReference.Formula.Text,
                                namedRangeLookup,
                                sheetIndexMap,
                                currentSheetIndex
                            );
                        }
                        // Category data is read only when it is numeric; text category references
                        // are not checked.
                        var categories = series.GetFirstChild<Charts.CategoryAxisData>();
                        if (categories?.NumberReference?.Formula?.Text != null)
                        {
                            CheckFormulaForNames(
                                categories.NumberReference.Formula.Text,
                                namedRangeLookup,
                                sheetIndexMap,
                                currentSheetIndex
                            );
                        }
                    }
                }

                // Check pivot tables
                var pivotTableParts = sheetPart.GetPartsOfType<PivotTableCacheDefinitionPart>();
                foreach (var pivotTablePart in pivotTableParts)
                {
                    var pivotDefinition = pivotTablePart.PivotCacheDefinition;
                    if (pivotDefinition != null)
                    {
                        // Look up the pivot cache
                        var pivotCache = workbookPart.PivotTableCacheDefinitionParts
                            .FirstOrDefault(p => pivotTablePart.Parts.Any(r => r.OpenXmlPart == p));
                        // The cache part is only used as a presence check; the names are read from
                        // pivotDefinition itself.
                        if (pivotCache != null)
                        {
                            var sharedItems = pivotDefinition.Descendants<SharedItems>();
                            foreach (var item in sharedItems)
                            {
                                // Shared item text is fed to the formula parser as if it were a
                                // formula; text that does not parse is dropped silently.
                                if (item.InnerText != null)
                                {
                                    CheckFormulaForNames(
                                        item.InnerText,
                                        namedRangeLookup,
                                        sheetIndexMap,
                                        currentSheetIndex
                                    );
                                }
                            }

                            // Check pivot source reference
                            var source = pivotDefinition.CacheSource?.WorksheetSource;
                            if (source?.Reference?.Value != null)
                            {
                                var rangeRef = source.Reference.Value;
                                var sheetRef = source.Sheet?.Value;
                                string formula;
                                // Detect if rangeRef is an external-workbook text (e.g., [1]Table1 or '[1]Sheet1'!A1)
                                bool containsExternalBracket = rangeRef.Contains('[') && rangeRef.Contains(']');
                                if (containsExternalBracket)
                                {
                                    // Do NOT prefix external-workbook refs with sheet name or the external workbook
                                    // index/name will be misinterpreted (e.g. 'Sheet1'![1]Table1 is invalid).
                                    formula = ResolveExternalReference(rangeRef, workbookPart);
                                }
                                else
                                {
                                    // Challenge: sometimes only rangeRef is set with existing referenced Sheet Name required to check for Excel named objects
                                    formula = string.IsNullOrEmpty(sheetRef)
                                        ? sheetName + "!" + rangeRef
                                        : sheetRef + "!" + rangeRef;
                                }
                                // For a local source with no sheet attribute, "A1:B5" on sheet
                                // "Data" becomes "Data!A1:B5" so that the sheet part selects the
                                // sheet-scoped name.
                                CheckFormulaForNames(
                                    formula,
                                    namedRangeLookup,
                                    sheetIndexMap,
                                    currentSheetIndex
                                );
                            }
                        }
                    }
                }
            });
        }

        // Helper: check if any of the named ranges appear as substrings in formulaText (case-insensitive)
        private static bool ContainsName(string formulaText, ICollection<string> namedRangeNames)
        {
            foreach (var name in namedRangeNames)
            {
                if (formulaText.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    return true;
                }
            }
            return false;
        }

        // Helper function to check formula for both named ranges and single names
        private static void CheckFormulaForNames(
            string formulaText,
            Dictionary<string, List<ExcelNamedObject>> namedRangeLookup,
            Dictionary<string, int> sheetIndexMap,
            int currentSheetIndex
        )
        {
            ExcelFormula excelFormula;
            try{
                // The text is prefixed with "=" so the tokenizer treats it as a formula; stored
                // formulas carry no leading "=".
                excelFormula = new ExcelFormula($"={formulaText}");
            }
            catch { 
                // A formula that cannot be parsed contributes no references rather than aborting
                // the scan.
                return; 
            } // skip parse errors

            foreach (var token in excelFormula)
            {
                // Only range operands are checked; names come through the tokenizer as range
                // operands.
                if (token.Type == ExcelFormulaTokenType.Operand &&
                    token.Subtype == ExcelFormulaTokenSubtype.Range)
                {

                    // Splits a token such as "[1]Sheet1!Sales" into workbook, worksheet and
                    // address parts; only the address is matched against names.
                    var referenceAddress = new RangeReferenceAddress(token.Value);

                    if (namedRangeLookup.TryGetValue(referenceAddress.Address, out var foundValue))
                    {
                        // Any workbook qualifier, including an unresolved "[1]", matches only
                        // workbook-scoped names.
                        if (!string.IsNullOrEmpty(referenceAddress.WorkbookName))
                        {
                            // Match scope of -1
                            var namedObject = foundValue.Find(c => c.Scope == -1);
                            if (namedObject != null)
                            {
                                namedObject.IsReferred = true;
                            }
                        }
                        else
                        {
                            ExcelNamedObject namedObject = null;
                            // An unqualified name follows Excel's rule: the current sheet's own
                            // name hides a workbook-level name of the same text.
                            if (string.IsNullOrEmpty(referenceAddress.WorksheetName))
                            {
                                // default to currentSheetIndex sheet scope. If not found, take a global scope name if available
                                namedObject = foundValue.Find(c => c.Scope == currentSheetIndex)
                                             ?? foundValue.Find(c => c.Scope == -1);
                            }
                            else if (sheetIndexMap.TryGetValue(
                                    referenceAddress.WorksheetName,
                                    out int targetScope
                                ))
                            {
                                // An explicit sheet qualifier matches only that sheet's local
                                // name, never the workbook-scoped one; an unknown sheet name
                                // matches nothing.
                                namedObject = foundValue.Find(c => c.Scope == targetScope);
                            }

                            if (namedObject != null)
                            {
                                namedObject.IsReferred = true;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resolves an external workbook reference from its numeric index to the actual filename.
        /// Example: "[1]Table1" → "=[Workbook.xlsx]Table1"
        /// </summary>
        /// <param name="refersTo">The external reference text (e.g., "=[1]Table1")</param>
        /// <param name="workbookPart">The current workbook part containing external reference metadata</param>
        /// <returns>Resolved reference string with actual filename, or original if resolution fails</returns>
        private static string ResolveExternalReference(string refersTo, WorkbookPart workbookPart)
        {
            // Returns the input unchanged on every failure path, so callers always get usable text
            // back.
            if (string.IsNullOrWhiteSpace(refersTo))
            {
                return refersTo;
            }

            // Check if this is an external reference (contains [n] pattern)
            if (!refersTo.Contains("["))
            {
                return refersTo; // Not an external reference
            }

            try
            {
                // Extract the index and the reference part
                var match = Regex.Match(refersTo, @"^(=?'?)\[(\d+)\](.*)$");
                if (!match.Success)
                {
                    return refersTo;
                }

                string prefix = match.Groups[1].Value;        // preserves '=' or "'" if present
                // The pattern allows only digits, but an index too large for an int throws here
                // and is caught below.
                int referenceIndex = int.Parse(match.Groups[2].Value);
                string namedPart = match.Groups[3].Value;   // rest: ThisWorkbook.Sheet1!Sales_Large or @!Sales_Large

                var externalReferences = workbookPart.Workbook?.Elements<ExternalReferences>().FirstOrDefault();
                if (externalReferences == null)
                {
                    return refersTo;
                }

                // ExternalReference elements are in workbook order; link "[n]" refers to the n-th
                // one.
                var externalReferenceList = externalReferences.Elements<ExternalReference>().ToList();

                // External references are 1-indexed typically, so subtract 1
                if (externalReferenceList.Count < referenceIndex)
                {
                    // An index of 0 passes this check and fails on the next line; that failure is
                    // caught and logged below.
                    return refersTo;
                }

                var externalRef = externalReferenceList[referenceIndex - 1];
                string relationshipId = externalRef.Id?.Value;

                if (string.IsNullOrWhiteSpace(relationshipId))
                {
                    return refersTo;
                }

                // Get the external workbook part and find its filename
                var linkedSystem = workbookPart.GetPartById(relationshipId);

                if (linkedSystem != null)
                {
                    foreach (ExternalRelationship externalRelationship in linkedSystem.ExternalRelationships)
                    {
                        var uriFullPath = externalRelationship.Uri?.ToString();
                        if (!string.IsNullOrWhiteSpace(uriFullPath))
                        {
                            // Uses the first non-empty external target of the link part, e.g.
                            // "[1]Table1" becomes "[Book2.xlsx]Table1".
                            return $"{prefix}[{externalRelationship.Uri}]{namedPart}";
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are only logged; the caller falls back to the unresolved text.
                Log.Warn($"Error resolving external reference '{refersTo}': {ex.Message}");
            }
            // Return original if anything fails
            return refersTo;
        }
    }
}
