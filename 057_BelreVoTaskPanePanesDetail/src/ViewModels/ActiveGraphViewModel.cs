/*
 * Decides whether the detail pane can show chart information for the current Office selection, and
 * loads that information off the calling thread. RefreshContext screens the selection; in Excel it
 * first requires an ALVATEC chart OLE object. CanDisplayChartInfo then wraps a PowerPoint active
 * graph, shows a loading message and starts SetUpChartInfo through the RefreshChart delegate's
 * BeginInvoke. SetUpChartInfo asks ServiceManager for chart data and either replaces the status
 * with a ChartInfoViewModel or shows a not-available message. The HasStatusMessage, HasActiveGraph
 * and HasTooLargeChart flags are cleared together before one of them is set, so the view normally
 * shows a single state.
 */
using System;
using System.Windows.Input;
using BelreVo.TaskPane.Panes.Detail.Properties;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Lib.PowerPoint;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.PowerPoint;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
	public partial class ActiveGraphViewModel : ViewModelBase
	{
		/// <summary>
		/// Guards the comparison between a finished request's query and CurrentQuery, which
		/// SetUpChartInfo makes on a thread-pool thread.
		/// </summary>
		readonly object _syncRoot = new object();

		readonly string NoDetailAvailableMessage = Resources.NoDetailAGMsg;

		BufferedEventFirer _bufferedChartRefresher;

		static ICommand _launchHelpActiveGraph;

		bool _hasStatusMessage;

		bool _hasActiveGraph;

		bool _hasTooLargeChart;

		ChartInfoViewModel _chartInfo;

		StatusMessageViewModel _statusMessage;

		private bool _isStartUpTimingNotified;

		private OfficeSelectionInfoBase _currentSelection;

		private AlvatecChartSelectionWrapper _alvatecChartSelectionWrapper;
		
		public ActiveGraphViewModel()
		{

		}

		/// <summary>
		/// Matches SetUpChartInfo's parameters so that method can be started asynchronously with
		/// BeginInvoke.
		/// </summary>
		private delegate void RefreshChart(string chartXml, string chartTemplate,
			AlvatecChartSelectionWrapper alvatecChartSelectionWrapper, ExcelFormulaParser queryObject);

		private void SetUpChartInfo(string chartXml, string chartTemplate,
			AlvatecChartSelectionWrapper alvatecChartSelectionWrapper, ExcelFormulaParser queryObject)
		{
			try
			{
				// The service call runs before the stale-result check, so a superseded request
				// still makes one call and its result is then dropped.
				var chartInfoData = ServiceManager.GetChartInfo(new ChartServiceArgs(chartXml, chartTemplate));

				lock (_syncRoot)
				{
					// A null query is never treated as stale. Only a non-null query that differs
					// from CurrentQuery when the data arrives is discarded, and the newer
					// request's display is left untouched.
					if (queryObject != null && queryObject != CurrentQuery)
					{
						return;
					}
				}

				if (chartInfoData == null)
				{
					SetStatusMessage(Resources.DetailNotAvailableAG);
					UpdateStartUpTiming("ActiveGraphNoDetailAvailable");
					return;
				}

				// ClearControls also hides the loading message shown by CanDisplayChartInfo; that
				// message object is not disposed here.
				ChartInfo = new ChartInfoViewModel(chartInfoData, alvatecChartSelectionWrapper);
				ClearControls();
				HasActiveGraph = true;
				UpdateStartUpTiming("ActiveGraphView");
			}
			catch (Exception e)
			{
				// Failures are only logged, so the loading message set before the background call
				// remains the visible state.
				TPLogger.Error(e);
			}
		}

		private void UpdateStartUpTiming(string contextType)
		{
			// Only the first outcome per instance reaches ContextManagerBase; once the flag is
			// set, later calls return early.
			if (_isStartUpTimingNotified || string.IsNullOrEmpty(contextType))
			{
				return;
			}

			ContextManagerBase.UpdateStartUpTiming(contextType, string.Empty, string.Empty);
			_isStartUpTimingNotified = true;
		}
		
		private void ClearControls()
		{
			// The chained assignment runs right to left, so each setter raises its own change
			// notification with false.
			HasStatusMessage = HasActiveGraph = HasTooLargeChart = false;
		}

		private void ClearStatusMessage()
		{
			if (StatusMessage != null)
			{
				StatusMessage.Dispose();
				StatusMessage = null;
			}
		}

		void SetStatusMessage(string message)
		{
			ClearStatusMessage();
			StatusMessage = new StatusMessageViewModel(message);
			ClearControls();
			HasStatusMessage = true;
		}
		
		private void SetStatusToNoDetailAvailable()
		{
			// Replaces StatusMessage without disposing the old one; RefreshContext's normal path
			// calls ClearStatusMessage first.
			StatusMessage = new ClickHereStatusMessageViewModel(NoDetailAvailableMessage,
				Resources.ClickhereforAGHelp, LaunchHelpActiveGraph);
			HasStatusMessage = true;
		}

		/// <summary>
		/// Returns false only in Excel when no ALVATEC chart is selected. In other hosts, and
		/// after any exception, the pane is claimed and true is returned.
		/// </summary>
		public bool RefreshContext(OfficeSelectionInfoBase selectionInfo)
		{
			try
			{
				// The host is matched by exact application name. Other hosts skip this
				// Excel-specific screen.
				if (Globals.OfficeAppInfo.Name == "Microsoft Excel" &&
					!IsActiveGraphSelected(selectionInfo))
				{
					return false;
				}

				// When the selection is not a displayable chart, the pane still claims it and
				// shows the help-link message instead of returning false.
				if (!CanDisplayChartInfo(selectionInfo))
				{
					ClearStatusMessage();
					ClearControls();
					SetStatusToNoDetailAvailable();
				}
				return true;
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
			SetStatusToNoDetailAvailable();
			return true;
		}

		/// <summary>
		/// Wraps the selected chart (a PowerPoint active graph holding an ALVATEC chart) and starts
		/// reading its chart information in the background, showing the loading message meanwhile;
		/// false when the selection holds no such chart.
		/// </summary>
		private bool CanDisplayChartInfo(OfficeSelectionInfoBase selectionInfo)
		{
			var activeGraph = (selectionInfo as PowerPointActiveObjectSelectionInfo)?.SelectedObject as ActiveGraphSelection;
			if (activeGraph == null)
			{
				return false;
			}

			var wrapper = new PowerPointALVATECChartSelectionWrapper(activeGraph);
			if (wrapper.AlvatecChartObject == null)
			{
				return false;
			}

			_currentSelection = selectionInfo;
			_alvatecChartSelectionWrapper = wrapper;
			// The loading message and its flags are set synchronously before the background work
			// starts, so the view switches to loading at once.
			SetStatusMessage(Resources.LoadingEllipses);
			RefreshChart refresh = SetUpChartInfo;
			// GetXmlString and GetXmlTemplate are evaluated on the calling thread while the
			// arguments are built; only SetUpChartInfo runs asynchronously. No callback is passed
			// and the IAsyncResult is discarded, so nothing waits for completion.
			refresh.BeginInvoke(wrapper.GetXmlString(), wrapper.GetXmlTemplate(), wrapper, CurrentQuery, null, null);
			return true;
		}

		/// <summary>
		/// True only for an Excel OLE object selection whose active graph is a ALVATEC chart
		/// instance.
		/// </summary>
		public static bool IsActiveGraphSelected(OfficeSelectionInfoBase selectionInfo)
		{
			var excelSelection = selectionInfo as ExcelSelectionInfoOleObject;
			if (excelSelection == null)
			{
				return false;
			}

			if (!excelSelection.IsActiveGraph())
			{
				return false;
			}

			var activeGraph = excelSelection.GetActiveGraph() as Interop.ALVATECChart.ALVATECChart;
			if (activeGraph == null)
			{
				return false;
			}
			return true;
		}

		public static ICommand LaunchHelpActiveGraph
		{
			// Created on first access and then shared by all instances; the number is passed
			// unchanged to the online assistant.
			get { return _launchHelpActiveGraph ?? (_launchHelpActiveGraph = new RelayCommand(o => OnlineAssistantHelper.LaunchOnlineAssistant(14514))); }
		}

		public bool HasStatusMessage
		{
			get { return _hasStatusMessage; }
			set
			{
				_hasStatusMessage = value;
				OnPropertyChanged("HasStatusMessage");
			}
		}

		public bool HasActiveGraph
		{
			get { return _hasActiveGraph; }
			set
			{
				_hasActiveGraph = value;
				OnPropertyChanged("HasActiveGraph");
			}
		}

		public bool HasTooLargeChart
		{
			get { return _hasTooLargeChart; }
			set
			{
				_hasTooLargeChart = value;
				OnPropertyChanged("HasTooLargeChart");
			}
		}

		public bool ShouldShowReferenceInfo
		{
			// True only when the host's application name is exactly the PowerPoint or Word name.
			get { return Globals.OfficeAppInfo.Name == "Microsoft PowerPoint" || Globals.OfficeAppInfo.Name == "Microsoft Word"; }
		}

		public ChartInfoViewModel ChartInfo
		{
			get { return _chartInfo; }
			set
			{
				_chartInfo = value;
				OnPropertyChanged("ChartInfo");
			}
		}

		public StatusMessageViewModel StatusMessage
		{
			get { return _statusMessage; }
			set
			{
				_statusMessage = value;
				OnPropertyChanged("StatusMessage");
			}
		}

		private ExcelFormulaParser CurrentQuery { get; set; }
	}
}
