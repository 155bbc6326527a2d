using System;
using Microsoft.Office.Interop.Excel;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.Utilities.Office.OiRemote
{
	using Excel = Microsoft.Office.Interop.Excel;
	/// <summary>
	/// Wrapper class for Excel.Worksheet. Provides methods for updating the current spreadsheet.
	/// </summary>
	public partial class SpreadsheetHandler : ISpreadsheetHandler
	{
		/// <summary>
		/// Moves specified sheet to the specified index, or the active sheet if no sheet is specified.
		/// </summary>
		/// <param name="newIndex"></param>
		/// <param name="options"></param>
		/// <returns></returns>
		public MoveSheetResult MoveSheet(int newIndex, MoveSheetOptions options = null)
		{
			try
			{
				var excelApp = new ExcelApplication(_excelInteropApp);
				// The selection is captured before the move so it can be restored when SelectSheet
				// is false.
				dynamic selection = excelApp.Selection;
				var sourceWb = GetTargetWorkbook(options?.SourceWorkbookName);
			    var targetWb = string.IsNullOrEmpty(options?.TargetWorkbookName)
				    ? sourceWb
				    : GetTargetWorkbook(options.TargetWorkbookName);
			    var ws = WorkbookHelper.GetTargetSheet(sourceWb, options?.WorksheetName);

				// if targeting a new workbook, the original sheets plus blank sheet 1 are concatenated into a new 
				// workbook so the index of the last sheet is sheets.Count
				var targetWbSheetCount = targetWb.Sheets.Count;
				var movingToNewWorkbook = targetWb != sourceWb;
				var totalWorksheetCount = movingToNewWorkbook ? targetWbSheetCount : targetWbSheetCount - 1;

				if (newIndex < 0 || newIndex > totalWorksheetCount)
				{
					throw new InvalidOperationException($"Invalid sheet index: {newIndex}. Must be between 0 and {totalWorksheetCount}.");
				}

				int oldIndex = ws.Index - 1;

				if (movingToNewWorkbook)
				{
					// A newIndex equal to the target's sheet count is allowed when moving across
					// workbooks and appends after the last sheet.
					if (newIndex >= targetWbSheetCount)
					{
						ws.Move(After: targetWb.Sheets[targetWbSheetCount]);
					}
					else
					{
						ws.Move(Before: targetWb.Sheets[newIndex + 1]);
					}
				}
				else
				{
					// When newIndex equals oldIndex no move is made.
					if (newIndex > oldIndex)
					{
						// Removing the sheet shifts the later ones down, so placing it after the
						// sheet now at 1-based newIndex+1 lands it at 0-based newIndex. With four
						// sheets, moving index 0 to 2 goes after Sheets[3].
						ws.Move(After: targetWb.Sheets[newIndex + 1]);
					}
					else if (newIndex < oldIndex)
					{
						ws.Move(Before: targetWb.Sheets[newIndex + 1]);
					}
				}
				
				// Excel sheets are 1-based while newIndex is 0-based. This reads the sheet at its
				// new position after the move.
				var sheet = targetWb.Sheets[newIndex + 1];

				// With null options neither branch runs, so whatever activation the move caused is
				// left as is.
				if (options?.SelectSheet == false && selection != null)
				{
					excelApp.SelectRange(selection);
				}
				else if (options?.SelectSheet == true)
				{
					targetWb.Activate();
					sheet.Activate();
				}

				return new MoveSheetResult(
					sheet.Name,
					oldIndex,
					newIndex,
					sourceWb.Name,
					targetWb.Name);
			}
			catch (Exception ex)
			{
				// Failures are reported in the result rather than thrown to the caller.
				return new MoveSheetResult(false, ex.Message);
			}
		}

		/// <summary>
		/// Zooms the specified sheet, or the active sheet if no sheet is specified.
		/// </summary>
		/// <param name="zoom"></param>
		/// <param name="options"></param>
		/// <returns></returns>
		public SetSheetZoomResult SetSheetZoom(int zoom, SetSheetZoomOptions options = null)
		{
			var excelApp = new ExcelApplication(_excelInteropApp);
			var previousScreenUpdating = excelApp.ScreenUpdating;
			excelApp.ScreenUpdating = false;

			try
			{
				ThrowIfBusyOrInEditMode(excelApp);
				dynamic selection = excelApp.Selection;

				var ws = WorkbookHelper.GetTargetSheet(GetTargetWorkbook(options?.WorkbookName), options?.SheetName);

				if (zoom < 10 || zoom > 400)
				{
					throw new InvalidOperationException("Zoom must be between 10 and 400");
				}
				else
				{
					// The zoom below applies to the active window's active sheet, so the target
					// sheet must be activated first.
					ws.Activate();

					_excelInteropApp.ActiveWindow.Zoom = zoom;
				}

				if (options?.SelectSheet == false && selection != null)
				{
					excelApp.SelectRange(selection);
				}

				return new SetSheetZoomResult(true, null);
			}
			catch (Exception ex)
			{
				return new SetSheetZoomResult(false, ex.Message);
			}
			finally
			{
				// Restored even when the zoom fails, so Excel is never left with screen updating
				// off.
				excelApp.ScreenUpdating = previousScreenUpdating;
			}
		}
	}
}
