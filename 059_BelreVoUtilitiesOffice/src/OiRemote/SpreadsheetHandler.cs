/*
 * Manages Excel names (named objects) and range border formatting through COM interop. Listing
 * reads every name in a target workbook along with its scope, and can optionally run an extra
 * evaluation on the saved file away from the calling thread. Add and remove resolve the workbook,
 * check that Excel is not busy or in edit mode, and map a scope to a sheet. Removing unused named
 * ranges collects all names, filters out print areas and preserved prefixes, then scans name
 * definitions, chart series, cell formulas, validation and conditional-format rules to mark
 * referenced candidates before deleting the rest. Scope is a zero-based sheet position, or -1 for
 * workbook level.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading.Tasks;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using Microsoft.Office.Interop.Excel;
using Application = Microsoft.Office.Interop.Excel.Application;
using Window = Microsoft.Office.Interop.Excel.Window;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using CfExcelApplication = BelreVo.Utilities.Office.Excel.ExcelApplication;

namespace BelreVo.Utilities.Office.OiRemote
{
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
        #region Border Formatting Helpers

        /// <summary>
        /// Applies border formatting from a <see cref="RangeBorderFormatting"/> to all supported border positions on the given range.
        /// </summary>
        private static void ApplyBorderFormatting(Range range, RangeBorderFormatting borders, List<string> errors)
        {
            // Each position is touched only when the model supplies it, so a null position leaves
            // that border of the range as it is; each one goes through its own TryApply call with
            // a label and the shared error list.
            if (borders.EdgeLeft != null)
                XlEnumResolver.TryApply("Borders.EdgeLeft", () => ApplyBorderLineFormatting(
                    range, XlBordersIndex.xlEdgeLeft, borders.EdgeLeft, errors), errors);

            if (borders.EdgeRight != null)
                XlEnumResolver.TryApply("Borders.EdgeRight", () => ApplyBorderLineFormatting(
                    range, XlBordersIndex.xlEdgeRight, borders.EdgeRight, errors), errors);

            if (borders.EdgeTop != null)
                XlEnumResolver.TryApply("Borders.EdgeTop", () => ApplyBorderLineFormatting(
                    range, XlBordersIndex.xlEdgeTop, borders.EdgeTop, errors), errors);

            if (borders.EdgeBottom != null)
                XlEnumResolver.TryApply("Borders.EdgeBottom", () => ApplyBorderLineFormatting(
                    range, XlBordersIndex.xlEdgeBottom, borders.EdgeBottom, errors), errors);

            // Inside and diagonal positions follow the same pattern as the four edges.
            if (borders.InsideHorizontal != null)
                XlEnumResolver.TryApply("Borders.InsideHorizontal", () => ApplyBorderLineFormatting(
                    range, XlBordersIndex.xlInsideHorizontal, borders.InsideHorizontal, errors), errors);

            if (borders.InsideVertical != null)
                XlEnumResolver.TryApply("Borders.InsideVertical", () => ApplyBorderLineFormatting(
                    range, XlBordersIndex.xlInsideVertical, borders.InsideVertical, errors), errors);

            if (borders.DiagonalDown != null)
                XlEnumResolver.TryApply("Borders.DiagonalDown", () => ApplyBorderLineFormatting(
                    range, XlBordersIndex.xlDiagonalDown, borders.DiagonalDown, errors), errors);

            if (borders.DiagonalUp != null)
                XlEnumResolver.TryApply("Borders.DiagonalUp", () => ApplyBorderLineFormatting(
                    range, XlBordersIndex.xlDiagonalUp, borders.DiagonalUp, errors), errors);
        }

        /// <summary>
        /// Applies formatting from a <see cref="BorderLineFormatting"/> to a single border position on the range.
        /// </summary>
        private static void ApplyBorderLineFormatting(Range range, XlBordersIndex borderIndex,
            BorderLineFormatting lf, List<string> errors)
        {
            // The Border object is fetched once and captured by every setter lambda below; the
            // prefix uses the enum member name, for example "Borders.xlEdgeTop", to label errors.
            var border = range.Borders[borderIndex];
            var prefix = $"Borders.{borderIndex}";

            // Line style is resolved first because a None style ends the method; if resolution
            // fails, colour, weight and tint are still attempted.
            if (XlEnumResolver.TryResolve<XlLineStyle>(lf.LineStyle, out var lineStyleValue, errors))
            {
                XlEnumResolver.TryApply(nameof(XlLineStyle), () => border.LineStyle = lineStyleValue, errors);
                // Setting LineStyle to None wipes Color/Weight; skip further formatting to avoid errors.
                if (lineStyleValue == (int)XlLineStyle.xlLineStyleNone)
                    return;
            }

            // Color is applied only when it has a value; ColorIndex and Weight are passed to the
            // resolve-and-apply helper, which receives the raw model values.
            if (lf.Color.HasValue)
                XlEnumResolver.TryApply(prefix + ".Color", () => border.Color = lf.Color.Value, errors);

            XlEnumResolver.TryResolveAndApply<XlColorIndex>(lf.ColorIndex, v => border.ColorIndex = v, errors);
            XlEnumResolver.TryResolveAndApply<XlBorderWeight>(lf.Weight, v => border.Weight = v, errors);

            if (lf.TintAndShade.HasValue)
                XlEnumResolver.TryApply(prefix + ".TintAndShade", () => border.TintAndShade = lf.TintAndShade.Value, errors);
        }

        #endregion

        /// <summary>
        /// Enumerating the names runs on the caller's thread; only the optional file-based
        /// evaluation is moved onto Task.Run.
        /// </summary>
        public async Task<ExcelNamedObject[]> GetWorkbookNamedObjects(string? workbookName = null, bool skipHidden = false,
            NamedObjectOptions? options = null)
        {
            var targetWb = GetTargetWorkbook(workbookName);
            var names = new List<ExcelNamedObject>();
            foreach (Name n in targetWb.Names)
            {
                if (skipHidden && !n.Visible) continue;

                var parentWs = n.Parent as Worksheet;
                // Worksheet-level names have a Worksheet as Parent, and the sheet's 1-based Index
                // becomes a zero-based scope (the third sheet gives 2); any other parent gives -1.
                var scope = parentWs != null ? parentWs.Index - 1 : -1;
                names.Add(new ExcelNamedObject
                {
                    Name = n.Name, RefersTo = n.RefersTo?.ToString(), IsVisible = n.Visible, Scope = scope
                });
            }

            // The same array is handed to the optional evaluation and then returned, so any
            // changes the evaluation makes to these objects reach the caller.
            var namedObjects = names.ToArray();

            // Opt-in evaluations can be expensive, so callers must request them explicitly.
            var requestedOptions = new HashSet<string>(
                options?.Properties ?? Array.Empty<string>(),
                StringComparer.OrdinalIgnoreCase);

            // The set compares case-insensitively, so "IsReferred" and "isreferred" run only once,
            // and unrecognised option names are ignored.
            foreach (var option in requestedOptions)
            {
                if (option.ToUpper() == "ISREFERRED")
                {
                    // The evaluation works from FullName on disk, so a workbook with an empty Path
                    // throws here; this method has no catch, so the exception reaches the caller.
                    if (string.IsNullOrEmpty(targetWb.Path))
                        throw new InvalidOperationException(
                            "IsReferred requires the workbook to be saved to disk.");

                    await Task.Run(() => Excel.OpenXmlHandler.FindReferredNamedObjects(
                        targetWb.FullName, namedObjects));
                }
            }

            return namedObjects;
        }

        public AddNamedObjectResult AddNamedObject(string name, NamedObjectType nameType, string refersTo, AddNamedObjectOptions? options = null)
        {
            try
            {
                // Blank arguments are reported in the result before Excel is touched at all.
                if (string.IsNullOrWhiteSpace(name))
                    return new AddNamedObjectResult("Name cannot be null or empty");
                if (string.IsNullOrWhiteSpace(refersTo))
                    return new AddNamedObjectResult("RefersTo cannot be null or empty");

                // The busy/edit-mode check runs before any workbook access; a throw from it is
                // caught below and returned as an error result.
                ThrowIfBusyOrInEditMode(new CfExcelApplication(_excelInteropApp));

                var targetWb = GetTargetWorkbook(options?.WorkbookName);

                var isVisible = options?.IsVisible ?? true;
                // Defaults are a visible, workbook-level name.
                var scope = options?.Scope ?? -1;

                var refersToValue = (object)refersTo;
                if (nameType == NamedObjectType.Range)
                {
                    // The address is resolved to a live Range on the scope sheet, or on the active
                    // sheet for workbook scope. Any failure, including a cast failure when that
                    // sheet is a chart sheet, falls back to the text "=" plus the address.
                    var rangeAddr = new RangeReferenceAddress(refersTo);
                    try
                    {
                        Worksheet ws = scope >= 0 ? (Worksheet)targetWb.Sheets[scope + 1] : targetWb.ActiveSheet;
                        refersToValue = ws.Range[rangeAddr.Address];
                    }
                    catch
                    {
                        refersToValue = "=" + rangeAddr.Address;
                    }
                }
                else if (nameType == NamedObjectType.Formula)
                {
                    // A formula gets a leading "=" if it lacks one, so "SUM(A1:A3)" becomes
                    // "=SUM(A1:A3)"; other types pass the raw string through unchanged.
                    refersToValue = refersTo.StartsWith("=") ? refersTo : "=" + refersTo;
                }

                // Sheets is 1-based, so scope 0 selects Sheets[1]; a non-worksheet at that
                // position fails the cast and ends up as an error result.
                if (scope < 0)
                    targetWb.Names.Add(name, refersToValue, Visible: isVisible);
                else
                    ((Worksheet)targetWb.Sheets[scope + 1]).Names.Add(name, refersToValue, Visible: isVisible);

                return new AddNamedObjectResult();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error adding named object:", ex);
                return new AddNamedObjectResult(ex.Message);
            }
        }

        public RemoveNamedObjectResult RemoveNamedObject(string name, RemoveNamedObjectOptions? options = null)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(name))
                    return new RemoveNamedObjectResult("Name cannot be null or empty");

                ThrowIfBusyOrInEditMode(new CfExcelApplication(_excelInteropApp));

                var targetWb = GetTargetWorkbook(options?.WorkbookName);
                var scope = options?.Scope ?? -1;

                // Scope mapping matches AddNamedObject, and the name is looked up by its text in
                // the chosen Names collection.
                if (scope < 0)
                    targetWb.Names.Item(name).Delete();
                else
                    ((Worksheet)targetWb.Sheets[scope + 1]).Names.Item(name).Delete();

                return new RemoveNamedObjectResult();
            }
            catch (System.Runtime.InteropServices.COMException comEx) when (comEx.ErrorCode == unchecked((int)0x800A03EC))
            {
                // This particular COM error code is reported as a not-found message and is not
                // logged, unlike other failures.
                return new RemoveNamedObjectResult($"Named object '{name}' not found.");
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error removing named object:", ex);
                return new RemoveNamedObjectResult(ex.Message);
            }
        }

        public RemoveUnusedNamedRangesResult RemoveUnusedNamedRanges(RemoveUnusedNamedRangesOptions? options = null)
        {
            try
            {
                ThrowIfBusyOrInEditMode(new CfExcelApplication(_excelInteropApp));

                var targetWb = GetTargetWorkbook(options?.WorkbookName);
                var names = targetWb.Names;
                // The names are copied into a list up front, with Count read once, so the
                // deletions later do not alter the 1-based collection being read.
                var count = names.Count;
                var comNames = new List<Name>(count);
                for (var i = 1; i <= count; i++)
                    comNames.Add(names.Item(i));

                // The preserved prefixes come from the options through GetReservedPrefixes and are
                // checked for every name below.
                var preservedPrefixes = GetReservedPrefixes(options?.PreservePrefixes);

                var scannedNames = comNames.Count;
                var skippedPrintArea = 0;
                var skippedPreservedPrefix = 0;
                var candidates = new List<NamedRangeCandidate>();

                foreach (Name comName in comNames)
                {
                    // Print-area and preserved-prefix names never become candidates, but every
                    // name in comNames is still scanned later as a possible referrer of the
                    // others.
                    if (IsPrintAreaName(comName))
                    {
                        skippedPrintArea++;
                        continue;
                    }

                    if (HasReservedPrefix(comName, preservedPrefixes))
                    {
                        skippedPreservedPrefix++;
                        continue;
                    }

                    // BareName from GetLocalName is the key used when matching formula text; Scope
                    // uses the same zero-based numbering as elsewhere in this class.
                    candidates.Add(new NamedRangeCandidate
                    {
                        ComName = comName,
                        BareName = GetLocalName(comName.Name),
                        Scope = comName.Parent is Worksheet parentWs ? parentWs.Index - 1 : -1,
                    });
                }

                // After this call, only candidates whose Referenced flag is still unset are
                // deleted.
                MarkReferencedNamedRanges(targetWb, comNames, candidates);

                var skippedReferenced = 0;
                var removed = new List<string>();
                foreach (var candidate in candidates)
                {
                    if (candidate.Referenced)
                    {
                        skippedReferenced++;
                        continue;
                    }

                    var comName = candidate.ComName;
                    // The qualified name is read before Delete so the report holds the name as it
                    // was.
                    var qualifiedName = comName.Name;
                    try
                    {
                        // A COM failure on one name is logged and skipped, so the remaining
                        // candidates are still processed and only successful deletions are listed.
                        comName.Delete();
                        removed.Add(qualifiedName);
                    }
                    catch (System.Runtime.InteropServices.COMException comEx)
                    {
                        OfficeLogger.Error("Failed to remove unused named range '" + qualifiedName + "':", comEx);
                    }
                }

                // Counts reconcile as scanned = print areas + preserved + referenced + removed +
                // failed deletes; for example 10 = 1 + 2 + 4 + 3 + 0.
                return RemoveUnusedNamedRangesResult.Succeeded(scannedNames, removed.Count,
                    skippedPrintArea, skippedPreservedPrefix, skippedReferenced, removed.ToArray());
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error removing unused named ranges:", ex);
                return RemoveUnusedNamedRangesResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Marks named ranges that are referenced by worksheet formulas, other names' definitions,
        /// validation rules, conditional formats or chart series.
        /// </summary>
        private void MarkReferencedNamedRanges(Workbook workbook, List<Name> allNames, List<NamedRangeCandidate> candidates)
        {
            // With no candidates there is nothing to mark, so the costly sheet scans are skipped.
            if (candidates.Count == 0)
                return;

            // Candidates are grouped case-insensitively by bare name. A workbook-level and a
            // sheet-level name can share one bucket, which is why the scope maps travel with it.
            var byBareName = new Dictionary<string, List<NamedRangeCandidate>>(StringComparer.OrdinalIgnoreCase);
            foreach (var candidate in candidates)
            {
                if (!byBareName.TryGetValue(candidate.BareName, out var bucket))
                {
                    bucket = new List<NamedRangeCandidate>();
                    byBareName[candidate.BareName] = bucket;
                }
                bucket.Add(candidate);
            }

            // Map sheet names to scope positions so formula text can resolve worksheet-local names.
            var sheetScope = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            // Sheets holds both worksheets and chart sheets, so each is read as dynamic for Name
            // and Index.
            var sheets = workbook.Sheets;
            int sheetCount = sheets.Count;
            for (var s = 1; s <= sheetCount; s++)
            {
                dynamic sheet = sheets[s];
                // The scope is Index - 1, matching the numbering used in candidate scopes.
                sheetScope[(string)sheet.Name] = (int)sheet.Index - 1;
            }

            // A name can be used only inside another name's definition, so every definition is
            // scanned as well, resolved in the scope of the name that holds it.
            foreach (Name n in allNames)
            {
                // Each definition is matched using the scope of the name that contains it as the
                // owner scope.
                var nameScope = n.Parent is Worksheet nameWs ? nameWs.Index - 1 : -1;
                MarkFromTexts(new string?[] { n.RefersTo?.ToString() }, byBareName, sheetScope, nameScope);
            }

            // Chart sheets have no cell formulas, but their series can refer to names.
            foreach (Microsoft.Office.Interop.Excel.Chart chartSheet in workbook.Charts)
            {
                // A chart sheet's owner scope comes from its own Index, the same numbering as
                // sheetScope.
                var chartFormulas = new List<string?>();
                AddSeriesFormulas(chartSheet, chartFormulas);
                MarkFromTexts(chartFormulas, byBareName, sheetScope, chartSheet.Index - 1);
            }

            var worksheets = workbook.Worksheets;
            int wsCount = worksheets.Count;
            for (var w = 1; w <= wsCount; w++)
            {
                // Cell formulas are marked first, with this worksheet's scope as owner.
                Worksheet ws = worksheets[w];
                var ownerScope = ws.Index - 1;
                MarkFromTexts(GetWorksheetFormulas(ws), byBareName, sheetScope, ownerScope);

                // Validation rules, conditional formats and embedded chart series can also use names.
                var extraFormulas = new List<string?>();
                try
                {
                    // Only cells that carry a validation rule are visited.
                    foreach (Range cell in ws.Cells.SpecialCells(XlCellType.xlCellTypeAllValidation))
                        AddRuleFormulas(cell.Validation, extraFormulas);
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    // SpecialCells raises an error when the sheet has no validation rules.
                }
                // Rule objects are read as dynamic because AddRuleFormulas reads Formula1 and
                // Formula2 by late binding.
                foreach (dynamic condition in ws.Cells.FormatConditions)
                    AddRuleFormulas(condition, extraFormulas);
                foreach (Microsoft.Office.Interop.Excel.ChartObject chartObject in
                         (Microsoft.Office.Interop.Excel.ChartObjects)ws.ChartObjects())
                    AddSeriesFormulas(chartObject.Chart, extraFormulas);
                // Rule and embedded-chart texts are matched with the same owner scope as the
                // sheet's cell formulas.
                MarkFromTexts(extraFormulas, byBareName, sheetScope, ownerScope);
            }
        }

        private void MarkFromTexts(IEnumerable<string?> texts, Dictionary<string, List<NamedRangeCandidate>> byBareName,
            Dictionary<string, int> sheetScope, int ownerScope)
        {
            foreach (var text in texts)
            {
                // Null or empty texts are skipped, and ContainsAnyName filters texts before the
                // full MarkFromFormula pass runs.
                if (!string.IsNullOrEmpty(text) && ContainsAnyName(text, byBareName.Keys))
                    MarkFromFormula(text, byBareName, sheetScope, ownerScope);
            }
        }

        private static void AddRuleFormulas(dynamic rule, List<string?> formulas)
        {
            // Formula1 and Formula2 do not apply to every rule type and raise an error when absent.
            try { formulas.Add((string)rule.Formula1); } catch (Exception) { }
            // Separate try blocks let a rule without Formula2 still contribute its Formula1;
            // failures are skipped silently.
            try { formulas.Add((string)rule.Formula2); } catch (Exception) { }
        }

        private static void AddSeriesFormulas(Microsoft.Office.Interop.Excel.Chart chart, List<string?> formulas)
        {
            foreach (Microsoft.Office.Interop.Excel.Series series in
                     (Microsoft.Office.Interop.Excel.SeriesCollection)chart.SeriesCollection())
            {
                // Each series is read in its own try, so one unreadable series formula does not
                // stop the rest.
                try { formulas.Add(series.Formula); } catch (System.Runtime.InteropServices.COMException) { }
            }
        }
    }
}
