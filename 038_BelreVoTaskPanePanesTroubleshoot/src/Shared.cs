/*
 * Static helpers for the troubleshooting pane: they format elapsed times, tell user worksheets
 * from hidden or reserved ones, name the active workbook, collect defined names with broken
 * references, and ask the user to confirm long-running actions. None of them keeps state, and they
 * can be called in any order.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.IO;
using Marshal = System.Runtime.InteropServices.Marshal;

namespace BelreVo.TaskPane.Panes.Troubleshooting
{
	public class Shared
	{
		/// <summary>
		/// Only the hours component is checked, and days are never printed, so 75 seconds gives
		/// "01:15.00 (mm:ss)".
		/// </summary>
		public static string TimeSpanToString(TimeSpan timeSpan)
		{
			if (timeSpan.Hours == 0)
			{
				return timeSpan.ToString(@"mm\:ss\.ff") + " (mm:ss)";
			}
			else
			{
				return timeSpan.ToString(@"hh\:mm\:ss\.ff") + " (hh:mm:ss)";
			}
		}

		public static bool IsUserWorkheet(Microsoft.Office.Interop.Excel.Worksheet worksheet)
		{
			// A sheet counts only when it is fully visible and has neither reserved name, so
			// hidden and very hidden sheets are excluded.
			return (worksheet != null) &&
				   (worksheet.Name != "__FDSCACHE__") &&
				   (worksheet.Name != "__APW_ACTIVE_FIELD_RESTORE__") &&
				   (worksheet.Visible == Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetVisible);
		}

		public static string GetFilename()
		{
			string fileName = null;
			if (Globals.ExcelApplication.ActiveWorkbook != null)
			{
				fileName = Globals.ExcelApplication.ActiveWorkbook.FullName;
				// Drops both the folder and the extension, so only the bare workbook name is
				// returned.
				fileName = System.IO.Path.GetFileNameWithoutExtension(fileName);
			}
			else
			{
				fileName = "NO WORKBOOK SELECTED";
			}
			return fileName;
		}

		public static List<Microsoft.Office.Interop.Excel.Name> GetNamesWithError(Microsoft.Office.Interop.Excel.Workbook workbook)
		{
			var result = new List<Microsoft.Office.Interop.Excel.Name>();
			if (workbook == null)
			{
				return result;
			}
			// Excel's Names collection is 1-based, and Count is read again on each pass.
			for (int i = 1; i <= workbook.Names.Count; i++)
			{
				var name = workbook.Names.Item(i);
				string refersTo = name.RefersTo.ToString();
				// A name is flagged when its RefersTo text contains "#ref" in any letter case or
				// begins with "[".
				if (refersTo.IndexOf("#ref", StringComparison.OrdinalIgnoreCase) > -1 || 
					refersTo.StartsWith("["))
				{
					result.Add(name);
				}
			}
			return result;
		}

		public static bool ContinueHelpAction()
		{
			var result = CustomWinformDialog.ShowDialog(
				"BelreVo",
				"Performing this action may take several minutes to complete. We strongly recommend you SAVE YOUR WORK before proceeding. Do you still want to continue?",
				Microsoft.VisualBasic.MsgBoxStyle.YesNo, Microsoft.VisualBasic.MsgBoxStyle.Critical);
			// Any answer other than No counts as consent to go on.
			return result != Microsoft.VisualBasic.MsgBoxResult.No;
		}
	}
}
