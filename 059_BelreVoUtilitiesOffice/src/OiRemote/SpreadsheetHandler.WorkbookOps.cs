/*
 * Workbook-level operations run against the Excel interop application held in _excelInteropApp.
 * They list and break external links, replace formulas with their values, list and delete
 * hyperlinks, report circular references, and find cells holding error values. Each public method
 * finds its workbook from an optional name and then walks workbook.Worksheets in order.
 * BreakExternalLink, HardcodeFormulas, GetCircularReferences and GetCellErrors catch exceptions
 * and return a result object carrying a success flag and message. The link-listing and hyperlink
 * methods let exceptions reach the caller.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
	public partial class SpreadsheetHandler : ISpreadsheetHandler
	{
			/// <summary>
			/// With null options or null Types, both Excel and OLE links are listed, Excel first.
			/// Each entry's Type is the LinkTypes name and its Status is the XlLinkStatus name, so
			/// BreakExternalLink can parse a returned entry back.
			/// </summary>
			public ExternalLink[] GetExternalLinks(GetExternalLinkOptions options = null)
		{
			_Workbook workbook = GetTargetWorkbook(options?.WorkbookName);

			var linkTypes = options?.Types ?? new[] { LinkTypes.Excel, LinkTypes.Ole };
			var links = new List<ExternalLink>();

			foreach (LinkTypes linkType in linkTypes)
			{
				XlLink xlLink;
				switch (linkType)
				{
					case LinkTypes.Excel:
						xlLink = XlLink.xlExcelLinks;
						break;
					case LinkTypes.Ole:
						xlLink = XlLink.xlOLELinks;
						break;
					default:
						// An unknown type throws here and is not caught, so one bad entry in Types
						// fails the whole call.
						throw new InvalidOperationException($"Link type {linkType} is not supported.");
				}

				// The null check covers a workbook with no links of this type, and the loop moves
				// on to the next type.
				object linksObject = workbook.LinkSources(xlLink);
				if (linksObject != null)
				{
					// The names are enumerated through IEnumerable rather than cast directly to an
					// array type.
					object[] linkNames = ((IEnumerable)linksObject).Cast<object>().ToArray();
					// The foreach casts each element to string, so a non-string entry would throw
					// InvalidCastException.
					foreach (string name in linkNames)
					{
						// LinkInfo returns a boxed int, so it is unboxed to int before the cast to
						// the enum.
						var status = (XlLinkStatus)(int)workbook.LinkInfo(
							name, XlLinkInfo.xlLinkInfoStatus);
						links.Add(new ExternalLink
						{
							Name = name,
							Status = status.ToString(),
							Type = linkType.ToString()
						});
					}
				}
			}

			return links.ToArray();
		}
		
		
				/// <summary>
				/// link.Type must be an exact LinkTypes name such as "Excel" or "Ole", because
				/// Enum.Parse is case-sensitive here. A bad type, a null link or a failing
				/// BreakLink all end up as a false result carrying the exception message.
				/// </summary>
				public BreakExternalLinkResult BreakExternalLink(ExternalLink link, BreakExternalLinkOptions options = null)
		{
			try
			{
				_Workbook workbook = GetTargetWorkbook(options?.WorkbookName);

				var linkTypeEnum = (LinkTypes) Enum.Parse(typeof(LinkTypes), link.Type);
				XlLinkType linkType;
				switch (linkTypeEnum)
				{
					case LinkTypes.Excel:
						linkType = XlLinkType.xlLinkTypeExcelLinks;
						break;
					case LinkTypes.Ole:
						linkType = XlLinkType.xlLinkTypeOLELinks;
						break;
					default:
						throw new ArgumentOutOfRangeException(nameof(linkTypeEnum), linkTypeEnum, null);
				}

				workbook.BreakLink(link.Name, linkType);

				return new BreakExternalLinkResult(true, null);
			}
			catch (Exception ex)
			{
				return new BreakExternalLinkResult(false, ex.Message);
			}
		}
		
		 				/// <summary>
		 				/// Cells that the helper rejects are skipped and not counted. A failure on
		 				/// one cell is logged and recorded by address, and the loop keeps going.
		 				/// The result reports the number of cells converted, plus the error map
		 				/// only when it is non-empty.
		 				/// </summary>
		 				public HardcodeFormulasResult HardcodeFormulas(HardcodeFormulasOptions options = null)
		{
			try
			{
				var excelApp = new ExcelApplication(_excelInteropApp);
				ThrowIfBusyOrInEditMode(excelApp);

				_Workbook workbook = GetTargetWorkbook(options?.WorkbookName);

				// Manual calculation stops each written value from recalculating its dependents
				// mid-loop. The previous mode is saved so the finally block can restore it.
				XlCalculation previousCalculationMode = _excelInteropApp.Calculation;
				_excelInteropApp.Calculation = XlCalculation.xlCalculationManual;

				int cellsHardcoded = 0;
				Dictionary<string, string> errors = new Dictionary<string, string>();

				try
				{
					var helper = new HardcodeFormulasHelper(this);
					foreach (Worksheet worksheet in workbook.Worksheets)
					{
						// Constants are included alongside formulas; the helper decides per cell
						// what to convert.
						Range formulaCells = GetNonEmptyCells(worksheet);

						if (formulaCells == null)
							continue;

						foreach (Range cell in formulaCells)
						{
							if (!helper.ShouldHardcodeFormula(cell, options?.FormulasToHardcode, options?.FormulasToNotHardcode))
								continue;

							try
							{
								helper.HardcodeFormulaValue(cell, excelApp, options?.FormulasToHardcode, options?.FormulasToNotHardcode);
								cellsHardcoded++;
							}
							catch (Exception innerEx)
							{
								string cellAddress = cell.SafeGetAddress();
								// The dictionary keeps one message per address, so a repeated
								// address keeps only the latest one.
								errors[cellAddress] = innerEx.Message;
								OfficeLogger.Warn($"Failed to hardcode formula in cell {cellAddress}: {innerEx.Message}");
							}
						}
					}

					return HardcodeFormulasResult.Succeeded(cellsHardcoded, errors.Count > 0 ? errors : null);
				}
				finally
				{
					// The mode is restored even if the loop throws, and before the outer catch
					// builds its failure result.
					_excelInteropApp.Calculation = previousCalculationMode;
				}
			}
			catch (Exception ex)
			{
				// This catches failures outside the per-cell loop, such as the busy check, the
				// workbook lookup or changing the calculation mode.
				return HardcodeFormulasResult.Failed($"Failed to hardcode formulas: {ex.Message}");
			}
		}

		/// <summary>
		/// SpecialCells throws COMException when no cell of the requested type exists. Each lookup
		/// is therefore caught separately, so a sheet with only formulas still returns them. Union
		/// is only called when both ranges exist; null comes back only when the used range has
		/// neither kind.
		/// </summary>
		private Range GetNonEmptyCells(Worksheet worksheet)
		{
			// Only get used range because that's how Data Manager does getUsedRangeFormulaValues via SpreadSheetDotNetExcel
			Range constants = null;
			Range formulas = null;

			try
			{
				constants = worksheet.UsedRange.SpecialCells(XlCellType.xlCellTypeConstants);
			}
			catch (COMException)
			{
				// no cells found in this category
			}

			try
			{
				formulas = worksheet.UsedRange.SpecialCells(XlCellType.xlCellTypeFormulas);
			}
			catch (COMException)
			{
				// no cells found in this category
			}

			// Since we are getting non-empty cells, we also union the constants with formulas
			if (constants == null && formulas == null)
				return null;
			if (constants == null)
				return formulas;
			if (formulas == null)
				return constants;
			return _excelInteropApp.Union(constants, formulas);
		}
		
		 		/// <summary>
		 		/// Results are in worksheet order, then in each sheet's hyperlink collection order,
		 		/// and each one is tagged with its sheet name.
		 		/// </summary>
		 		public HyperlinkInfo[] GetAllHyperlinksInWorkbook(string workbookName = null)
		{
			_Workbook workbook = GetTargetWorkbook(workbookName);

			var allHyperlinksInWorkbook = new List<HyperlinkInfo>();
			foreach (Worksheet worksheet in workbook.Worksheets)
			{
				foreach (Hyperlink hyperlink in worksheet.Hyperlinks)
				{
					allHyperlinksInWorkbook.Add(new HyperlinkInfo(hyperlink.Address, hyperlink.TextToDisplay, worksheet.Name));
				}
			}

			return allHyperlinksInWorkbook.ToArray();
		}
		
		
				/// <summary>
				/// A null or empty WorksheetNames list applies to every sheet. Otherwise sheet
				/// names are matched ignoring case.
				/// </summary>
				public void RemoveMatchingHyperlinks(RemoveMatchingHyperlinksOptions options = null)
		{
			_Workbook workbook = GetTargetWorkbook(options?.WorkbookName);

			string[] targetWorksheetNames = options?.WorksheetNames ?? Array.Empty<string>();
			bool hasFilter = targetWorksheetNames.Length > 0;

			foreach (Worksheet worksheet in workbook.Worksheets)
			{
				if (hasFilter && !targetWorksheetNames.Contains(worksheet.Name, StringComparer.OrdinalIgnoreCase))
					continue;

				RemoveMatchingHyperlinks(worksheet, options?.Substrings);
			}
		}

		private static void RemoveMatchingHyperlinks(Worksheet worksheet, string[] substrings)
		{
			// With no substrings nothing is deleted, so null options leave the workbook unchanged.
			if (substrings == null || substrings.Length == 0)
				return;

			Hyperlinks hyperlinks = worksheet.Hyperlinks;
			// The 1-based collection is walked from the end, because Delete shifts later items
			// down. With three links, deleting item 2 moves item 3 into slot 2, which has already
			// been visited.
			for (int i = hyperlinks.Count; i >= 1; i--)
			{
				Hyperlink hyperlink = hyperlinks[i];
				// A null address becomes empty so IndexOf can run. Note that an empty substring
				// makes IndexOf return 0 and so matches every hyperlink.
				var address = hyperlink.Address ?? string.Empty;
				bool matches = substrings.Any(sub =>
					address.IndexOf(sub, StringComparison.OrdinalIgnoreCase) >= 0);
				if (matches)
					hyperlink.Delete();
			}
		}
		
		 /// <summary>
        /// Get's the workbook's iterative calculation settings, and 
        /// returns a list of cell references that make up circular reference.
        /// </summary>
		public GetCircularReferencesResult GetCircularReferences(GetCircularReferencesOptions options = null)
		{
			try
			{
				_Workbook workbook = GetTargetWorkbook(options?.WorkbookName);

				// Get iterative calculation settings.
				var iterativeInfo = new IterativeCalculationInfo
				{
					Enabled = _excelInteropApp.Iteration,
					MaxIterations = _excelInteropApp.MaxIterations,
					MaxChange = _excelInteropApp.MaxChange
				};

				var circularReferences = new List<WorksheetCircularReferences>();

				// If iterative calc is enabled and calc mode is not manual,
				// return an empty list.
                if (iterativeInfo.Enabled && _excelInteropApp.Calculation != XlCalculation.xlCalculationManual)
                {
                    return GetCircularReferencesResult.Succeeded(iterativeInfo, circularReferences.ToArray());
                }

				// Collect circular reference addresses per worksheet.
				foreach (Worksheet worksheet in workbook.Worksheets)
				{
					// CircularReference is null when the sheet has none; otherwise its address is
					// recorded under the sheet name.
					Range circularReferenceRange = worksheet.CircularReference;
					if (circularReferenceRange != null)
					{
						circularReferences.Add(new WorksheetCircularReferences
						{
							WorksheetName = worksheet.Name,
							Address = circularReferenceRange.SafeGetAddress()
						});
					}
				}

				return GetCircularReferencesResult.Succeeded(iterativeInfo, circularReferences.ToArray());
			}
			catch (Exception ex)
			{
				return GetCircularReferencesResult.Failed($"Failed to scan for circular references: {ex.Message}");
			}
		}
		
		/// <summary>
		/// Scans the workbook for cells with error values, including both standard Excel errors
		/// (e.g., #VALUE!, #DIV/0!) and custom error strings specified in options. Data is fetched in chunks
		/// to avoid memory issues and ensure performance on large workbooks.
		/// </summary>
		/// <param name="options">Optional parameters including workbook name and a list of other error strings to check for</param>
		/// <returns>A success/failure result with a list of worksheets and their cell addresses that contain errors
		/// </returns>
		public GetCellErrorsResult GetCellErrors(GetCellErrorsOptions options = null)
		{
			try
			{
				var excelApp = new ExcelApplication(_excelInteropApp);
				ThrowIfBusyOrInEditMode(excelApp);

				// When OtherErrors is given it becomes a set with the default case-sensitive
				// comparer, so custom error strings must match exactly.
				HashSet<string> otherErrors = options?.OtherErrors != null ? new HashSet<string>(options.OtherErrors) : null;

				_Workbook workbook = WorkbookHelper.GetTargetWorkbook(_excelInteropApp, options?.WorkbookName);
				// Dynamic array support is read once and passed to every sheet scan.
				bool isDynamicArrayAware = excelApp.IsDynamicArrayAware;

				var worksheetErrors = new List<WorksheetCellErrors>();

				foreach (Worksheet worksheet in workbook.Worksheets)
				{
					WorksheetCellErrors cellErrors = ScanWorksheetForErrors(worksheet, excelApp, isDynamicArrayAware, otherErrors);
					if (cellErrors != null)
					{
						worksheetErrors.Add(cellErrors);
					}
				}

				return new GetCellErrorsResult(true, worksheetErrors, null);
			}
			catch (Exception ex)
			{
				OfficeLogger.Error("Error scanning workbook for cells with errors:", ex);
				return new GetCellErrorsResult(false, null, ex.Message);
			}
		}
		
		/// <summary>
		/// The sheet's used range is read in row chunks of about 50,000 cells. For example, 120
		/// columns gives 50000/120 = 416 rows per chunk, so 1000 rows are read as chunks of 416,
		/// 416 and 168 rows. Math.Max keeps at least one row per chunk on very wide sheets.
		/// </summary>
		private WorksheetCellErrors ScanWorksheetForErrors(Worksheet worksheet, ExcelApplication excelApp,
			bool isDynamicArrayAware, HashSet<string> otherErrors)
		{
			// Get the used range of the worksheet
			Range usedRange = worksheet.UsedRange;
			if (usedRange == null)
				return null;

			var excelErrorCells = new List<CellErrorInfo>();
			var otherErrorCells = new List<CellErrorInfo>();

			int totalRows = usedRange.Rows.Count;
			int totalCols = usedRange.Columns.Count;
			int startRow = usedRange.Row;
			int startCol = usedRange.Column;

			int chunkRows = Math.Max(1, 50000 / totalCols);

			for (int rowOffset = 0; rowOffset < totalRows; rowOffset += chunkRows)
			{
				int currentChunkRows = Math.Min(chunkRows, totalRows - rowOffset);

				// Each chunk spans the used range's full width, starting at its first column, from
				// row startRow+rowOffset to that row plus currentChunkRows minus one.
				Range chunkRange = worksheet.Range[
					worksheet.Cells[startRow + rowOffset, startCol],
					worksheet.Cells[startRow + rowOffset + currentChunkRows - 1, startCol + totalCols - 1]];

				(List<CellErrorInfo> excelErrors, List<CellErrorInfo> otherErrorsFound) = ScanChunkForErrors(
					chunkRange, excelApp, isDynamicArrayAware, otherErrors);

				excelErrorCells.AddRange(excelErrors);
				otherErrorCells.AddRange(otherErrorsFound);
			}

			// A sheet with no errors returns null, and GetCellErrors leaves it out of the result.
			if (excelErrorCells.Count == 0 && otherErrorCells.Count == 0)
				return null;

			// Either list is set to null when empty, so a sheet may report only one kind of error.
			return new WorksheetCellErrors
			{
				WorksheetName = worksheet.Name,
				ExcelErrors = excelErrorCells.Count > 0 ? excelErrorCells : null,
				OtherErrors = otherErrorCells.Count > 0 ? otherErrorCells : null
			};
		}
		
		/// <summary>
		/// A single-cell range yields a scalar rather than a two-dimensional array. It is wrapped
		/// into a one-element array so callers always receive object[,].
		/// </summary>
		private static object[,] NormalizeChunkValues(object rawValues)
		{
			if (rawValues is object[,] arr)
				return arr;

			return new object[,] { { rawValues } };
		}
	}
}
