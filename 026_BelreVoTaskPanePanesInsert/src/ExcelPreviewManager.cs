/*
 * Shows in Excel where an insert would land, using the previewer that matches the DataPreview
 * setting. The ExcelPreviewer getter replaces and disposes the held previewer whenever the setting
 * no longer matches its type, so each use follows the current setting. UpdatePreview checks that
 * the mode can output and that Excel is ready, then generates the output range. It highlights that
 * range, or shows a warning highlight when the range has a problem. Errors are logged and the
 * preview is cleared.
 */
namespace BelreVo.TaskPane.Panes.Insert
{
	using System;
	using System.Diagnostics.CodeAnalysis;
	using BelreVo.TaskPane.Lib;
	using BelreVo.TaskPane.Lib.Excel;
	using PersistSettings = BelreVo.TaskPane.Lib.SidebarSettings;
	using BelreVo.TaskPane.Panes.Insert.ViewModels;
	using BelreVo.Utilities.Office.Excel;

	/// <summary>
	/// Previews the range to be inserted in Excel, using the previewer chosen in the settings
	/// </summary>
	public class ExcelPreviewManager : PreviewManagerBase
	{
		/// <summary>
		/// Highlights or alerts the selection
		/// </summary>
		private IExcelPreviewer _excelPreviewer = null;

		/// <summary>
		/// Gets or sets a value indicating whether [require cell shift].
		/// </summary>
		/// <value>
		///   <c>true</c> if [require cell shift]; otherwise, <c>false</c>.
		/// </value>
		public bool RequireCellShift { get; set; }

		/// <summary>
		/// RequireCellShift decides whether the current formula range is passed to the content and
		/// merged-cell checks.
		/// </summary>
		public ExcelPreviewManager(bool requiresCellShift)
		{
			this.RequireCellShift = requiresCellShift;
		}

		private IExcelPreviewer ExcelPreviewer
		{
			get
			{
				// Since && binds tighter than ||, each setting value is paired with its own type
				// check. A null field fails every is test, so the first access creates a
				// previewer. A setting outside the three values leaves the field unchanged,
				// possibly null.
				if (PersistSettings.DataPreview.Value == DataPreviewType.True
						&& !(_excelPreviewer is ExcelHighlighter)
						|| PersistSettings.DataPreview.Value == DataPreviewType.False
						&& !(_excelPreviewer is ExcelOutputSelector)
						|| PersistSettings.DataPreview.Value == DataPreviewType.NoPreview
						&& !(_excelPreviewer is ExcelNoPreviewer))
				{
					((IDisposable)_excelPreviewer)?.Dispose();

					if (PersistSettings.DataPreview.Value == DataPreviewType.True)
					{
						_excelPreviewer = AppDependentObjectFactory.NewExcelHighlighter();
					}
					else if (PersistSettings.DataPreview.Value == DataPreviewType.False)
					{
						_excelPreviewer = AppDependentObjectFactory.NewExcelOutputSelector();
					}
					else if (PersistSettings.DataPreview.Value == DataPreviewType.NoPreview)
					{
						_excelPreviewer = AppDependentObjectFactory.NewExcelNoPreviewer();
					}
				}
				return _excelPreviewer;
			}
		}

		public override bool IsVisiblePreviewType
		{
			get { return PersistSettings.DataPreview.Value != DataPreviewType.NoPreview; }
		}

		public override void Dispose()
		{
			((IDisposable)_excelPreviewer)?.Dispose();
		}

		/// <summary>
		/// Updates the range.
		/// </summary>
		public override void UpdatePreview(InsertControlViewModelBase vm)
		{
			try
			{
				if (vm.ShouldSkipPreview) return;

				// Only previewers that need an output range go any further.
				if (ExcelPreviewer != null && vm.Options != null && ExcelPreviewer.RequiresOutputRange)
				{
					string outputMessage;
					if (vm.Options.Mode.CanOutput(
						vm.IdentifierListViewModel,
						vm.FormulaWorkspaceViewModel,
						out outputMessage))
					{
						if (vm.Status.Equals(InsertControlViewModelBase.StatusHandler.StatusValue.NotConnected))
						{
							return;
						}

						if (vm.SuspendHighlight)
						{
							return;
						}

						if (Globals.ExcelApplication.IsInEditMode)
						{
							return;
						}

						if (!Globals.ExcelApplication.HasActiveWorkbook)
						{
							return;
						}

						var outputRange = (vm.Options.Mode as IExcelOutputGenerator).GenerateExcelOutput(
							vm.IdentifierListViewModel,
							vm.FormulaWorkspaceViewModel,
							vm.Options);

						// Checked again after generation, so a skip that was set while the output
						// was built stops anything from being drawn.
						if (vm.ShouldSkipPreview) return;

						// The previous highlight is removed before any new highlight or warning is
						// drawn.
						ExcelPreviewer.Clear();

						IExcelOutputRange currentFormula = null;
						if (RequireCellShift)
						{
							// Without a required cell shift, null is passed to the content and
							// merged-cell checks.
							currentFormula = outputRange.GetCurrentFormulaRange(true, false);
						}

						if (outputRange.OutOfBounds())
						{
							// An out-of-bounds range is reduced to its in-bounds part and shown as
							// a warning, skipping the other checks.
							IExcelOutputRange r = outputRange.GetSmallestRangeInBounds();
							ExcelPreviewer.WarningHighlightSelection(r);
							return;
						}

						if (outputRange.HasInvalidArrayFormula()
							|| outputRange.ContainsCircularReference()
							|| outputRange.HasCellContents(currentFormula)
							|| outputRange.HasMergedCells(currentFormula))
						{
							ExcelPreviewer.WarningHighlightSelection(outputRange);
							return;
						}

						ExcelPreviewer.HighlightSelection(outputRange);

						// If the content preview fails, the normal highlight is replaced by a
						// warning highlight.
						if (vm.PreviewContents && !ExcelPreviewer.PreviewContents(outputRange))
						{
							ExcelPreviewer.Clear();

							ExcelPreviewer.WarningHighlightSelection(outputRange);
						}
					}
					else
					{
						// When the mode cannot output, any earlier highlight is cleared.
						ExcelPreviewer.Clear();
					}
				}
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
				// Any failure clears the preview so no stale highlight remains.
				this.ClearPreview();
			}
		}

		/// <summary>
		/// Clears this instance.
		/// </summary>
		public override void ClearPreview()
		{
			try
			{
				// Nothing is cleared when the pane is not connected to Office.
				if (!Globals.ConnectedToOffice)
				{
					return;
				}

				// Reading ExcelPreviewer may create a previewer for the current setting just to
				// clear it.
				if (ExcelPreviewer != null)
				{
					ExcelPreviewer.Clear();
				}
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}
	}
}
