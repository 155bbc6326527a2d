using System;
using System.Collections.Generic;
using System.Linq;
using DMInterfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
	public partial class SpreadsheetHandler : ISpreadsheetHandler
	{
		#region Constants

		private const string CalculationModeAutomatic = "automatic";
		private const string CalculationModeAutomaticExceptTables = "automaticExceptTables";
		private const string CalculationModeManual = "manual";
		private const int FormulaScanChunkSize = 50000;

		#endregion Constants

		#region Declarations and properties

		private IRedoUndoController _undoRedoController;

		private const int CellErrorScanChunkSize = 50000;

		private readonly Microsoft.Office.Interop.Excel.Application _excelInteropApp;

		private readonly BelreVo.Interop.CoiDirector.ICoiDirectorInternal _coiDirector;

		#endregion Declarations and properties

		#region Private member methods

		/// <summary>
		/// Marks referenced/unreferenced sheets.
		/// Scans worksheet formulas, chart series and named ranges, and stops as soon as every sheet
		/// has been found to be referenced.
		/// </summary>
		private void FindReferencedSheets( Workbook workbook, List<Sheet> sheets )
		{
			// Every listed sheet starts as unreferenced. A duplicate Name in sheets makes
			// ToDictionary throw.
			var sheetNameReferenceDictionary = sheets.ToDictionary( s => s.Name, s => false );
			// Counts down as sheets are found; zero lets every scan stop early.
			var unreferencedCount = sheetNameReferenceDictionary.Count;

			foreach ( dynamic sheetObject in workbook.Sheets )
			{
				// Exit early when all sheets are referenced
				if ( unreferencedCount == 0 )
				{
					break;
				}

				var sheetName = sheetObject.Name;

				// Chart sheets have no cell formulas, so scan their series formulas.
				if (sheetObject is Chart chart)
				{
					ScanChartSeriesForReferences( chart, sheetName, sheetNameReferenceDictionary, ref unreferencedCount );
					// Chart sheets skip the cell and shape scans below, which belong to
					// worksheets.
					continue;
				}

				// Scan the worksheet's cell formulas for sheet names.
				ScanWorksheetFormulasForReferences( sheetObject, sheetName, sheetNameReferenceDictionary, ref unreferencedCount );
				// Checked again here so the shape scan is skipped once every sheet is found.
				if ( unreferencedCount == 0 )
				{
					break;
				}

				// Worksheet shapes may hold embedded charts, so check those
				var objectShapes = sheetObject.Shapes;
				foreach ( var shapeObject in objectShapes )
				{
					var shape = (Shape) shapeObject;
					if ( shape.HasChart == Microsoft.Office.Core.MsoTriState.msoTrue )
					{
						ScanChartSeriesForReferences( shape.Chart, sheetName, sheetNameReferenceDictionary, ref unreferencedCount );
					}
				}
			}

			// Add a formula scan over named ranges since ranges aren't handled by the other scans
			if (unreferencedCount > 0)
			{
				// Runs only while some sheet is still unreferenced.
				ScanNamedRangesForReferences( workbook, sheetNameReferenceDictionary, ref unreferencedCount );
			}

			// Set the IsReferenced property of model sheet objects
			foreach (var sheet in sheets)
			{
				if (sheetNameReferenceDictionary.TryGetValue(sheet.Name, out var referenced))
				{
					sheet.IsReferenced = referenced;
				}
			}
		}

		/// <summary>
		/// Reads the formulas of the worksheet's used range in chunks of rows and scans the formula strings
		/// for inter-sheet references.
		/// </summary>
		private void ScanWorksheetFormulasForReferences(
			Worksheet worksheet,
			string currentSheetName,
			Dictionary<string, bool> sheetNameReferenceDictionary,
			ref int unreferencedCount )
		{
			var usedRange = worksheet.UsedRange;
			if (usedRange == null)
			{
				return;
			}

			if (!TryGetUsedRangeFormulaMatchingCellRange( usedRange, out var firstRow, out var firstColumn, out var rowCount, out var columnCount ))
			{
				return;
			}

			// Rows per chunk, so that each read covers about FormulaScanChunkSize cells. For
			// example, 20 columns gives 50000 / 20 = 2500 rows. Math.Max keeps the step at least 1
			// when there are more than 50000 columns; otherwise the division gives 0 and the loop
			// never advances.
			var cellsPerChunk = Math.Max( 1, FormulaScanChunkSize / columnCount );
			for (var row = 0; row < rowCount; row += cellsPerChunk)
			{
				// Exit early when all sheets are referenced
				if ( unreferencedCount == 0 )
				{
					break;
				}
				// The last chunk may be shorter. With 6000 rows and 2500 rows per chunk, the
				// chunks are 2500, 2500 and 1000 rows.
				var chunkRowCount = Math.Min( cellsPerChunk, rowCount - row );
				// Cells is 1-based and the end cell is inclusive, hence the -1 on both the last
				// row and the last column.
				var wantedRange = worksheet.Range[worksheet.Cells[firstRow + row, firstColumn], worksheet.Cells[firstRow + row + chunkRowCount - 1, firstColumn + columnCount - 1]];
				object[,] chunkValues = NormalizeChunkValues( wantedRange.Formula );
				// The loops take their bounds from the array itself, so no index base is assumed.
				var minRow = chunkValues.GetLowerBound( 0 );
				var maxRow = chunkValues.GetUpperBound( 0 );
				var minColumn = chunkValues.GetLowerBound( 1 );
				var maxColumn = chunkValues.GetUpperBound( 1 );
				for (var chunkRow = minRow; chunkRow <= maxRow; chunkRow++)
				{
					for (var chunkColumn = minColumn; chunkColumn <= maxColumn; chunkColumn++)
					{
						// Non-string entries are skipped and cannot mark a sheet.
						if ( !(chunkValues[chunkRow, chunkColumn] is string formulaText) )
						{
							continue;
						}

						// Only check formulas that contain a possible reference
						if ( !string.IsNullOrEmpty( formulaText ) && formulaText.Contains( "!" ))
						{
							CheckFormulaForReferences( formulaText, currentSheetName, sheetNameReferenceDictionary, ref unreferencedCount);
						}
					}
				}
			}
		}

		/// <summary>
		/// The first row and column of the used range and its size, which the formulas are read by;
		/// false when it holds no cells.
		/// </summary>
		private static bool TryGetUsedRangeFormulaMatchingCellRange( Range usedRange, out int firstRow, out int firstColumn, out int rowCount, out int columnCount )
		{
			firstRow = usedRange.Row;
			firstColumn = usedRange.Column;
			rowCount = usedRange.Rows.Count;
			columnCount = usedRange.Columns.Count;
			return rowCount > 0 && columnCount > 0;
		}

		/// <summary>
		/// Scans the series formulas of a chart for sheet references.
		/// </summary>
		private void ScanChartSeriesForReferences( Chart chart, string currentSheetName,
			Dictionary<string, bool> sheetNameReferenceDictionary, ref int unreferencedCount )
		{
			try
			{
				var seriesCollection = chart.SeriesCollection();
				IEnumerable<Series> seriesList;
				// SeriesCollection() can return a single Series, so it is wrapped to share the
				// loop below.
				if ( seriesCollection is Series singleSeries )
				{
					seriesList = new[] { singleSeries };
				}
				else
				{
					// seriesCollection is a series collection, so we need to iterate it
					// must cast to IEnumerable to use Linq's Cast()
					seriesList = ( (System.Collections.IEnumerable) seriesCollection ).Cast<Series>();
				}

				foreach ( var series in seriesList )
				{
					// Try to scan series formula
					try
					{
						// A failing series is logged and the remaining series are still scanned.
						CheckFormulaForReferences( series.Formula, currentSheetName, sheetNameReferenceDictionary, ref unreferencedCount);
					}
					catch (Exception e)
					{
						OfficeLogger.Error("Failed to scan chart series formula for sheet references", e);
					}
				}
			}
			catch ( Exception e )
			{
				// Failures are logged and not rethrown, so the caller goes on to the remaining
				// sheets.
				OfficeLogger.Error("Failed to scan chart for sheet references", e);
			}
		}

		#endregion Private member methods
	}
}
