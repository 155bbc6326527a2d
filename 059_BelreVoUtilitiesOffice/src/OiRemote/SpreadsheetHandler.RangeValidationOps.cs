using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using ExcelInterop = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote {
    public partial class SpreadsheetHandler : ISpreadsheetHandler {
        /// <summary>
        /// Builds a match record for one cell. Each property is read in its own try block, so a COM
        /// failure on one part (for example a comment or hyperlink collection that cannot be read)
        /// leaves that part unset instead of losing the whole result.
        /// </summary>
        private SearchCellMatch BuildSearchCellMatch(ExcelInterop.Range cell, string worksheetName, string searchTerm, bool matchCase, bool matchEntireCellContents) {
            // The address is always taken in A1 style, whatever reference style the workbook uses,
            // so callers receive a consistent format.
            var searchResult = new SearchCellMatch(cell.Address[Type.Missing, Type.Missing, ExcelInterop.XlReferenceStyle.xlA1], worksheetName);

            try {
                // The value is copied without testing it against the search term; only the
                // formula, text, comment and hyperlinks are filtered by TextMatches.
                if (cell.Value2 != null)
                    searchResult.Value = cell.Value2;
            }
            catch { }
            try {
                if (cell.Formula != null && TextMatches(cell.Formula, searchTerm, matchCase, matchEntireCellContents)) {
                    searchResult.Formula = cell.Formula;
                }
            }
            catch { }
            try {
                if (cell.Text != null && TextMatches(cell.Text, searchTerm, matchCase, matchEntireCellContents)) {
                    searchResult.Text = cell.Text;
                }
            }
            catch { }
            try {
                // Text() is called once per check, so the comment is read up to three times. An
                // empty comment is skipped before matching, because an empty search term would
                // otherwise match it in substring mode.
                if (cell.Comment != null && !string.IsNullOrEmpty(cell.Comment.Text()) && TextMatches(cell.Comment.Text(), searchTerm, matchCase, matchEntireCellContents)) {
                    searchResult.Comment = cell.Comment.Text();
                }
            }
            catch { }
            try {
                if (cell.Hyperlinks != null && cell.Hyperlinks.Count > 0) {
                    // The list is created whenever the cell has any hyperlink, so a cell whose
                    // links do not match gets an empty list rather than null.
                    searchResult.Hyperlinks = new List<HyperlinkInfo>();
                    foreach (ExcelInterop.Hyperlink hyperlink in cell.Hyperlinks) {
                        // && binds tighter than ||, so a link matches when either its display text
                        // or its address matches the term, each tested only when it is not null.
                        if (hyperlink.TextToDisplay != null && TextMatches(hyperlink.TextToDisplay, searchTerm, matchCase, matchEntireCellContents) || hyperlink.Address != null && TextMatches(hyperlink.Address, searchTerm, matchCase, matchEntireCellContents)) {
                            searchResult.Hyperlinks.Add(new HyperlinkInfo(hyperlink.Address, hyperlink.TextToDisplay, worksheetName));
                        }
                    }
                }
            }
            catch { }

            return searchResult;
        }

        /// <summary>
        /// Comparison is ordinal, optionally case-insensitive, so it ignores culture rules. For
        /// example "Total" matches "total" only when matchCase is false, and with
        /// matchEntireCellContents false "tot" matches "Subtotal". An empty searchTerm matches any
        /// non-null text in substring mode.
        /// </summary>
        private bool TextMatches(string text, string searchTerm, bool matchCase, bool matchEntireCellContents) {
            var stringCompare = matchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            if (matchEntireCellContents) {
                return string.Equals(text, searchTerm, stringCompare);
            }
            else {
                return text.IndexOf(searchTerm, stringCompare) >= 0;
            }
        }

        /// <summary>
        /// Moves a range of cells from source to destination.
        /// </summary>
        /// <param name="source">A <see cref="RangeReferenceAddress"/> to move</param>
        /// <param name="destination">A <see cref="RangeReferenceAddress"/> to move to; only requires top-left corner</param>
        /// <param name="options">Additional options for moving</param>
        /// <returns>A <see cref="MoveRangeResult"/>, success will be true if move was successful, false otherwise</returns>
        public MoveRangeResult MoveRange(RangeReferenceAddress source, RangeReferenceAddress destination, MoveRangeOptions options = null) {
            try {
                ExcelInterop.Range sourceRange = GetRangeFromReferenceAddress(source);
                ExcelInterop.Range destinationRange = GetRangeFromReferenceAddress(destination);

                // Excel rejects range operations while a cell is being edited or the application
                // is busy, so both states are turned into specific exceptions before anything is
                // changed.
                var excelApp = new ExcelApplication(_excelInteropApp);
                if (excelApp.IsInEditMode)
                    throw new ExcelEditModeException("Excel application must not be in edit mode to move range.");
                if (excelApp.AppIsBusy)
                    throw new ExcelAppIsBusyException("Excel application is busy and cannot move a range.");

                // A null options object or an unset PreserveSource means a cut, so the source
                // cells are emptied by default.
                if (options?.PreserveSource ?? false) {
                    sourceRange.Copy(destinationRange);
                } else {
                    sourceRange.Cut(destinationRange);
                }

                return new MoveRangeResult(true);
            } catch (Exception ex) {
                OfficeLogger.Error("Error moving range:", ex);
                return new MoveRangeResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Clears the contents, formatting, comments, hyperlinks, notes, outline, and/or all of a <see cref="Microsoft.Office.Interop.Excel.Range"/>.
        /// </summary>
        /// <param name="options"><see cref="ClearRangeOptions"/> Specifies which portion of <paramref name="address"/> to clear, default will clear everything</param>
        /// <param name="address">A <see cref="RangeReferenceAddress"/> to specify the portion of the worksheet to clear</param>
        /// <returns>A <see cref="SimpleSuccessResponse"/>, success will be true if clear was successful, false otherwise</returns>
        public SimpleSuccessResponse ClearRange(RangeReferenceAddress address, ClearRangeOptions options) {
            try {
                ExcelInterop.Range range = GetRangeFromReferenceAddress(address);

                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                // Any ClearType not listed, including All, falls through to Range.Clear, which
                // removes everything. A null options object throws here and is reported as a
                // failed clear.
                switch (options.ClearType) {
                    case ClearType.Comments:
                        range.ClearComments();
                        break;
                    case ClearType.Contents:
                        range.ClearContents();
                        break;
                    case ClearType.Formats:
                        range.ClearFormats();
                        break;
                    case ClearType.Hyperlinks:
                        range.ClearHyperlinks();
                        break;
                    case ClearType.Notes:
                        range.ClearNotes();
                        break;
                    case ClearType.Outline:
                        range.ClearOutline();
                        break;
                    case ClearType.All:
                    default:
                        range.Clear();
                        break;
                }
                return new SimpleSuccessResponse(true);
            } catch (Exception ex) {
                OfficeLogger.Error("Error clearing range:", ex);
                return new SimpleSuccessResponse(false, ex.Message);
            }
        }

        /// <summary>
        /// Creates Data Validation for a <see cref="Microsoft.Office.Interop.Excel.Range"/>.
        /// </summary>
        /// <param name="validation"><see cref="ValidationOptions"/> Data validation configuration options</param>
        /// <param name="address">A <see cref="RangeReferenceAddress"/> to specify the portion of the worksheet for Data Validation</param>
        /// <returns>A <see cref="AddValidationResult"/>, success will be true if AddValidation was successful, false otherwise.</returns>
        public AddValidationResult AddValidation(RangeReferenceAddress address, ValidationOptions validation) {
            try {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);

                // Only Type is required; every other setting is optional and is sent to Excel as
                // Type.Missing or left unassigned when null.
                if (validation == null || validation.Type == null) {
                    throw new ArgumentException("Validation type is required.", nameof(validation));
                }

                // Resolve each enum: an unrecognized value throws ArgumentException.
                var resolvedType = (ExcelInterop.XlDVType)ResolveXlEnum<ExcelInterop.XlDVType>(validation.Type, "validation type");
                // Unset alert style and operator are passed as Type.Missing so Excel applies its
                // own defaults for those arguments.
                var resolvedAlertStyle = validation.AlertStyle != null
                    ? (object)ResolveXlEnum<ExcelInterop.XlDVAlertStyle>(validation.AlertStyle, "alert style")
                    : Type.Missing;
                var resolvedOperator = validation.Operator != null
                    ? (object)ResolveXlEnum<ExcelInterop.XlFormatConditionOperator>(validation.Operator, "operator")
                    : Type.Missing;
                // Formulas are passed through as given; Excel checks them when the rule is added.
                object resolvedFormula1 = validation.Formula1 ?? (object)Type.Missing;
                object resolvedFormula2 = validation.Formula2 ?? (object)Type.Missing;

                // Clear then Add, so remove previous data validation
                range.Validation.Delete();
                range.Validation.Add(resolvedType, resolvedAlertStyle, resolvedOperator, resolvedFormula1, resolvedFormula2);

                // If setting any optional property fails, the validation just added is deleted
                // again, so the range never keeps a rule that was only half configured. The
                // rethrow keeps the wrapped InvalidOperationException that names the failing
                // property, though rethrowing the caught object resets its stack trace.
                try {
                    ApplyValidationProperties(range.Validation, validation);
                } catch (Exception propertyEx) {
                    range.Validation.Delete();
                    throw propertyEx;
                }

                return new AddValidationResult(true);
            } catch (Exception ex) {
                OfficeLogger.Error("Error adding validation:", ex);
                return new AddValidationResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Deletes Data Validation for a <see cref="Microsoft.Office.Interop.Excel.Range"/>.
        /// </summary>
        /// <param name="address">A <see cref="RangeReferenceAddress"/> to specify the portion of the worksheet for Data Validation</param>
        /// <returns>A <see cref="DeleteValidationResult"/>, success will be true if DeleteValidation was successful, false otherwise</returns>
        public DeleteValidationResult DeleteValidation(RangeReferenceAddress address) {
            // Deleting validation on a range with no rule is left to Excel; any exception it
            // raises is logged and reported as a failure.
            try {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                var range = GetRangeFromReferenceAddress(address);
                range.Validation.Delete();
                return new DeleteValidationResult(true);
            } catch (Exception ex) {
                OfficeLogger.Error("Error deleting validation:", ex);
                return new DeleteValidationResult(false, ex.Message);
            }
        }

        /// <summary>
        /// Resolves an enum value to its underlying Interop <c>Microsoft.Office.Interop.Excel.Xl*</c> value, throwing <see cref="ArgumentException"/> on failure.
        /// </summary>
        private static int ResolveXlEnum<TEnum>(object value, string errorLabel) where TEnum : struct, Enum {
            // Collects every reason the resolver gives, so the exception message lists all of them
            // joined by "; ".
            var errors = new List<string>();
            if (!XlEnumResolver.TryResolve<TEnum>(value, out var underlyingValue, errors)) {
                throw new ArgumentException($"Invalid {errorLabel}: " + string.Join("; ", errors));
            }
            return underlyingValue;
        }

        /// <summary>
        /// Assigns optional <see cref="ValidationOptions"/> properties onto a live <see cref="Microsoft.Office.Interop.Excel.Validation"/> sub-object. Caller is responsible for stripping the parent <c>Validation</c> when this throws, so a partial <c>Add</c> result is rolled back.
        /// </summary>
        private static void ApplyValidationProperties(ExcelInterop.Validation validation, ValidationOptions options) {
            // Records which property was being assigned when the COM call threw, so the wrapped
            // exception can name it. It stays null only if the failure happens before the first
            // assignment.
            string currentProperty = null;
            try {
                if (options.ErrorMessage != null) {
                    currentProperty = nameof(options.ErrorMessage);
                    validation.ErrorMessage = options.ErrorMessage;
                }
                if (options.ErrorTitle != null) {
                    currentProperty = nameof(options.ErrorTitle);
                    validation.ErrorTitle = options.ErrorTitle;
                }
                // Nullable flags are assigned only when set, so an unset flag keeps the value
                // Excel gave the new rule.
                if (options.IgnoreBlank.HasValue) {
                    currentProperty = nameof(options.IgnoreBlank);
                    validation.IgnoreBlank = options.IgnoreBlank.Value;
                }
                if (options.InCellDropdown.HasValue) {
                    currentProperty = nameof(options.InCellDropdown);
                    validation.InCellDropdown = options.InCellDropdown.Value;
                }
                if (options.InputMessage != null) {
                    currentProperty = nameof(options.InputMessage);
                    validation.InputMessage = options.InputMessage;
                }
                if (options.InputTitle != null) {
                    currentProperty = nameof(options.InputTitle);
                    validation.InputTitle = options.InputTitle;
                }
                if (options.ShowError.HasValue) {
                    currentProperty = nameof(options.ShowError);
                    validation.ShowError = options.ShowError.Value;
                }
                if (options.ShowInput.HasValue) {
                    currentProperty = nameof(options.ShowInput);
                    validation.ShowInput = options.ShowInput.Value;
                }
            } catch (Exception ex) {
                throw new InvalidOperationException(
                    $"Failed to apply validation property '{currentProperty}'.",
                    ex);
            }
        }
    }
}
