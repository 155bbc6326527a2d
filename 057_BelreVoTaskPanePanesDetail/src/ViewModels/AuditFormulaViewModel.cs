/*
 * Shows the audit detail for a parsed formula and keeps the pane's expander layout. Refresh
 * records the formula as CurrentQuery and answers the deactivated-formula case at once with a
 * click-here status. Otherwise it starts GetAuditFormulaInfo through the RefreshDetail delegate's
 * BeginInvoke. That method fetches detail data from ServiceManager and drops the result if
 * CurrentQuery has moved on; if not, it builds AuditInfo and FormulaInfo and sets the visibility
 * flags for the formula's context. ExpanderStates holds five expander flags, and
 * SaveAndCollapseExpandersState and RestoreExpandersState work as a pair to collapse them
 * temporarily and bring them back.
 */
using System;
using System.Threading;
using System.Windows.Input;
using BelreVo.TaskPane.Panes.Detail.Properties;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
	public class AuditFormulaViewModel : ViewModelBase
	{
		/// <summary>
		/// Five expander flags the view binds to; each setter raises change notification on every
		/// set, even when the value is unchanged.
		/// </summary>
		public class ExpanderStates : ViewModelBase
		{
			bool _isAuditFormulaDataItemExpanded;

			bool _isFormulaPendingDataItemExpanded;

			bool _isHtmlReportExpanded;

			bool _isFormulaDefinitionExpanded;

			bool _isFormulasSectionExpanded;

			public ExpanderStates(bool expandersState)
			{
				SetExpanderStates(expandersState);
			}

			/// <summary>
			/// The chained assignment runs right to left, so all five setters fire with the same
			/// value.
			/// </summary>
			public void SetExpanderStates(bool expanderState)
			{
				IsAuditFormulaDataItemExpanded =
					IsFormulaDefinitionExpanded =
						IsFormulaPendingDataItemExpanded =
							IsFormulasSectionExpanded =
								IsHtmlReportExpanded = expanderState;
			}

			/// <summary>
			/// Copies the flags from another instance. A null argument means there is no snapshot,
			/// and everything is expanded.
			/// </summary>
			public void UpdateExpanderStates(ExpanderStates expanders)
			{
				if (expanders != null)
				{
					IsAuditFormulaDataItemExpanded = expanders.IsAuditFormulaDataItemExpanded;
					IsFormulaDefinitionExpanded = expanders.IsFormulaDefinitionExpanded;
					IsFormulaPendingDataItemExpanded = expanders.IsFormulaPendingDataItemExpanded;
					IsFormulasSectionExpanded = expanders.IsFormulasSectionExpanded;
					IsHtmlReportExpanded = expanders.IsHtmlReportExpanded;
				}
				else
				{
					SetExpanderStates(true);
				}
			}

			public bool IsAuditFormulaDataItemExpanded
			{
				get { return _isAuditFormulaDataItemExpanded; }
				set
				{
					_isAuditFormulaDataItemExpanded = value;
					OnPropertyChanged("IsAuditFormulaDataItemExpanded");
				}
			}

			public bool IsFormulaPendingDataItemExpanded
			{
				get { return _isFormulaPendingDataItemExpanded; }
				set
				{
					_isFormulaPendingDataItemExpanded = value;
					OnPropertyChanged("IsFormulaPendingDataItemExpanded");
				}
			}

			public bool IsHtmlReportExpanded
			{
				get { return _isHtmlReportExpanded; }
				set
				{
					_isHtmlReportExpanded = value;
					OnPropertyChanged("IsHtmlReportExpanded");
				}
			}

			// Formula Definition
			public bool IsFormulaDefinitionExpanded
			{
				get { return _isFormulaDefinitionExpanded; }
				set
				{
					_isFormulaDefinitionExpanded = value;
					OnPropertyChanged("IsFormulaDefinitionExpanded");
				}
			}

			// Formulas Content Pane UI (Tabs/Expand/Collapse)
			public bool IsFormulasSectionExpanded
			{
				get { return _isFormulasSectionExpanded; }
				set
				{
					_isFormulasSectionExpanded = value;
					OnPropertyChanged("IsFormulasSectionExpanded");
				}
			}
		}

		/// <summary>
		/// Guards only the stale-result comparison in GetAuditFormulaInfo, which runs on a
		/// thread-pool thread while Refresh may set CurrentQuery again.
		/// </summary>
		private readonly object _syncRoot = new object();

		// used to store the state of the expanders
		private ExpanderStates _saveExpanderStates;

		private ExpanderStates _expanderStates;

		bool _hasDataItemAudit;

		string _rawFormula;

		bool _hasDataItemPendingRefresh;

		bool _hasDetailHtmlReport;

		bool _hasAuditableFormula;

		bool _hasStatusMessage;

		private const int RetryTimerDelay = 200;

		readonly string NoDetailAvailabeMessage = Resources.DetailNotAvailableMsg;

		readonly string LoadingMessage = Resources.LoadingEllipses;

		BaseFormulaParser _currentQuery;

		AuditInfoViewModel _auditInfo;

		FormulaInfoViewModel _formulaInfo;

		StatusMessageViewModel _statusMessage;

		static ICommand _launchHelpDeactivatedEqualsAlvatec;

		/// <summary>
		/// Set by SaveAndCollapseExpandersState and cleared by the first RestoreExpandersState that
		/// follows, so a restore without a prior save does nothing.
		/// </summary>
		private bool _shouldReExpand;

		public EventHandler<SelectionChangedEventArgs> DoRefreshRetryEvent;

		private bool _isStartUpTimingNotified;

		public AuditFormulaViewModel()
		{
			// audit is initialized as Expanded (Not saved). it is collapsed when upon refresh when user had collapsed it earlier.
			Expanders = new ExpanderStates(true);
		}

		/// <summary>
		/// Calling this twice before a restore copies the already-collapsed states on the second
		/// call, so the later restore leaves everything collapsed.
		/// </summary>
		public void SaveAndCollapseExpandersState()
		{
			// The snapshot is created once, on first use, and reused after that.
			_saveExpanderStates = _saveExpanderStates ?? new ExpanderStates(false);
			_saveExpanderStates.UpdateExpanderStates(Expanders);
			Expanders.SetExpanderStates(false);
			_shouldReExpand = true;
		}

		public void RestoreExpandersState()
		{
			if (!_shouldReExpand)
			{
				return;
			}

			_shouldReExpand = false;
			Expanders.UpdateExpanderStates(_saveExpanderStates);
		}

		public bool Refresh(BaseFormulaParser formula)
		{
			try
			{
				// Set first so that a fetch still running for an older formula sees a different
				// CurrentQuery and drops its result. A null formula throws on the next line; the
				// catch logs it and false is returned.
				CurrentQuery = formula;

				// This case needs no service call: the status and its flags are set synchronously
				// and true is returned.
				if (CurrentQuery.FormulaContext == BaseFormulaParser.Context.DeactivatedEqualsAlvatec)
				{
					if (StatusMessage != null)
					{
						StatusMessage.Dispose();
					}
					StatusMessage =
						new ClickHereStatusMessageViewModel(
							DeactivatedEqualsAlvatecCodeMessage,
							Resources.ClickHereToLearnMore,
							LaunchHelpDeactivatedEqualsAlvatec,
							string.Empty,
							$"{Resources.DeactivatedFormula}\n{CurrentQuery.DeactivatedEqualsFdsFormula}");

					ResetControls();
					HasStatusMessage = true;
					// Cleared so that the next fetch shows the loading message again.
					SkipNextLoadingStatus = false;
					return true;
				}

				// An invalid formula returns false, with CurrentQuery already replaced and the
				// displayed detail left as it was.
				if (CurrentQuery.IsValid)
				{
					//Asynchronously refresh data for formula.
					new RefreshDetail(GetAuditFormulaInfo).BeginInvoke(CurrentQuery, null, null);
					return true;
				}
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
			return false;
		}

		private static void OnRefresh()
		{
			try
			{
				// The scroll reset is posted through MainThread.Post because OnRefresh is called
				// from the background fetch. Errors inside the posted callback are logged
				// separately from errors in posting.
				MainThread.Post(o =>
				{
					try
					{
						ResizableControlBase.ScrollToTop(); // Reset the position of the scroll bar.
					}
					catch (Exception e)
					{
						TPLogger.Error(e);
					}
				});
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}

		private void ResetControls()
		{
			// Hides every section, the status message included, before the caller turns one back
			// on.
			HasAuditableFormula = HasDataItemAudit = HasDataItemPendingRefresh = HasDetailHtmlReport = HasStatusMessage = false;
		}

		void SetStatusMessage(string message)
		{
			if (StatusMessage != null)
			{
				StatusMessage.Dispose();
				StatusMessage = null;
			}

			StatusMessage = new StatusMessageViewModel(message);
			ResetControls();
			HasStatusMessage = true;
		}

		private void GetAuditFormulaInfo(BaseFormulaParser formula)
		{
			try
			{
				// A previous HTML report may have asked to skip this message; the flag is reset
				// later in this method.
				if (!SkipNextLoadingStatus)
				{
					SetStatusMessage(LoadingMessage);
				}

				DetailServiceData auditInfoData;
				// For row-oriented formulas the offsets swap. With IsRow true, ArrayRowOffset 3
				// and ArrayColumnOffset 1 give arrayRows 1 and arrayCols 3.
				var arrayRows = formula.IsRow ? formula.ArrayColumnOffset : formula.ArrayRowOffset;
				var arrayCols = formula.IsRow ? formula.ArrayRowOffset : formula.ArrayColumnOffset;
				var excelFormula = formula as ExcelFormulaParser;

				if (formula.FormulaContext == BaseFormulaParser.Context.DynamicArray)
				{
					// This path dereferences excelFormula, so a dynamic-array formula from another
					// parser type throws and ends in the catch's not-available message.
					var svc = new CydadexDetailServiceAuditInformation(excelFormula.DatalinkCallback);
					svc.ExecuteDatalinkCallback();
					auditInfoData = ServiceManager.GetCydadexDetailServiceData(svc.CydadexDetailServiceArgs);
				}
				else
				{
					// The context enum is sent as its integer value. CellReferences is null when
					// the parser is not an ExcelFormulaParser.
					auditInfoData = ServiceManager.GetDetailServiceData(new DetailServiceArgs(formula.FqlFormula,
					formula.FqlFormulaForDisplay, arrayRows,
					arrayCols, formula.Symbol, Convert.ToInt32(formula.FormulaContext),
					formula.RawFormula,
					excelFormula?.CellReferences));
				}

				lock (_syncRoot)
				{
					// if current query is previously executed query while the new query has been fired, lets stop the operation here.
					if (CurrentQuery != null && CurrentQuery != formula)
					{
						// Returns without touching any display state and leaves it to the newer
						// request.
						return;
					}
				}

				// A null or invalid result shows the not-available message and reports that
				// outcome for startup timing.
				if (auditInfoData == null ||
					!auditInfoData.IsValid)
				{
					SetStatusMessage(NoDetailAvailabeMessage);
					UpdateStartUpTiming("NoDetailAvailableForAuditFormula", formula.FqlFormula);
					return;
				}

				AuditInfo = new AuditInfoViewModel(auditInfoData.AuditData, formula);
				FormulaInfo = new FormulaInfoViewModel(auditInfoData.FormulaData);
				//In 2014 Formulastat is displayed in detail header. Handle case when Display name to be not shown when there are no audit labels.
				FormulaInfo.ShouldShowShortDescription = !AuditInfo.IsFormulaWithoutBreakdown() || AuditInfo.GetTopMostAuditLabel() != FormulaInfo.ShortDescription;
				RawFormula = formula.RawFormula;
				OnRefresh();
				// Also hides the loading message; the switch below then turns on the sections for
				// this context.
				ResetControls();
				switch (formula.FormulaContext)
				{
					case BaseFormulaParser.Context.DynamicArray:
					case BaseFormulaParser.Context.AuditableFormula:
					case BaseFormulaParser.Context.AuditableFormulaFql:
					case BaseFormulaParser.Context.AuditableFormulaScreening:
					case BaseFormulaParser.Context.DeactivatedAlvatec:
						HasAuditableFormula = true;
						// The report and data-item sections depend on what AuditInfoViewModel
						// allows for this data.
						HasDetailHtmlReport = AuditInfo != null && AuditInfo.ShowDetailHtmlReport;
						HasDataItemAudit = AuditInfo != null && AuditInfo.ShowDataItem;
						UpdateStartUpTiming("AuditFormula", formula.FqlFormula);
						break;

					case BaseFormulaParser.Context.DownloadingTemplate:
					case BaseFormulaParser.Context.ScreeningTemplate:
						HasAuditableFormula = true;
						HasDataItemPendingRefresh = true;
						UpdateStartUpTiming("AuditFormula", formula.FqlFormula);
						break;

					default:
						// Any other context shows the not-available message and is logged as
						// unhandled.
						SetStatusMessage(NoDetailAvailabeMessage);
						UpdateStartUpTiming("NoDetailAvailableForAuditFormula", formula.FqlFormula);
						TPLogger.Error($"Unhandled FormulaParser.Context: {formula.FormulaContext}");
						break;
				}


				// Reset here so a skip lasts for one fetch only, unless the new report asks for it
				// again.
				SkipNextLoadingStatus = false;
				if (HasDetailHtmlReport)
				{
					object skipLoadingState = false;
					// Only a bool stored under this key changes the flag; a missing key or a value
					// of another type leaves it false.
					AuditInfo.HtmlReportState.TryGetValue("SIDEBAR_SKIP_LOADING", out skipLoadingState);
					if (skipLoadingState is bool)
					{
						SkipNextLoadingStatus = (bool)skipLoadingState;
					}
				}

				LogUsage(formula.FormulaContext);
			}
			catch (Exception e)
			{
				// Any failure, including one in the service call, replaces the display with the
				// not-available message.
				SetStatusMessage(NoDetailAvailabeMessage);
				TPLogger.Error(e);
			}
		}

		/// <summary>
		/// Only five contexts are logged; the rest, including DynamicArray and DeactivatedAlvatec,
		/// return without logging.
		/// </summary>
		private static void LogUsage(BaseFormulaParser.Context context)
		{
			try
			{
				string usageType;
				switch (context)
				{
					case BaseFormulaParser.Context.AuditableFormula:
						usageType = "AuditableFormula";
						break;

					case BaseFormulaParser.Context.AuditableFormulaFql:
						usageType = "AuditableFormulaFql";
						break;

					case BaseFormulaParser.Context.AuditableFormulaScreening:
						usageType = "AuditableFormulaScreening";
						break;

					case BaseFormulaParser.Context.DownloadingTemplate:
						usageType = "DownloadingTemplate";
						break;

					case BaseFormulaParser.Context.ScreeningTemplate:
						usageType = "ScreeningTemplate";
						break;

					default:
						return;

				}

				// For example, ScreeningTemplate logs the event DetailDisplayScreeningTemplate.
				TPLogger.LogSidebarEvent($"DetailDisplay{usageType}");
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}

		private void UpdateStartUpTiming(string contextType, string formula)
		{
			// Only the first outcome per instance is reported, with the formula text as its
			// detail.
			if (_isStartUpTimingNotified || string.IsNullOrEmpty(contextType))
			{
				return;
			}

			ContextManagerBase.UpdateStartUpTiming(contextType, "Formula", formula);
			_isStartUpTimingNotified = true;
		}

		#region VM Properties

		public static ICommand LaunchHelpDeactivatedEqualsAlvatec
		{
			get
			{
				// Created on first access and shared by all instances; the number is passed
				// unchanged to the online assistant.
				return _launchHelpDeactivatedEqualsAlvatec ??
					   (_launchHelpDeactivatedEqualsAlvatec = new RelayCommand(o => OnlineAssistantHelper.LaunchOnlineAssistant(1)));
			}
		}

		public ExpanderStates Expanders
		{
			get
			{
				return _expanderStates;
			}
			set
			{
				// Unlike the other setters, this one notifies only when a different instance is
				// assigned.
				if (_expanderStates != value)
				{
					_expanderStates = value;
					OnPropertyChanged("Expanders");
				}
			}
		}

		public bool HasDataItemAudit
		{
			get { return _hasDataItemAudit; }
			set
			{
				_hasDataItemAudit = value;
				OnPropertyChanged("HasDataItemAudit");
			}
		}

		public string RawFormula
		{
			get { return _rawFormula; }
			set
			{
				_rawFormula = value;
				OnPropertyChanged("RawFormula");
			}
		}

		public bool HasDataItemPendingRefresh
		{
			get { return _hasDataItemPendingRefresh; }
			set
			{
				_hasDataItemPendingRefresh = value;
				OnPropertyChanged("HasDataItemPendingRefresh");
			}
		}

		public bool HasDetailHtmlReport
		{
			get { return _hasDetailHtmlReport; }
			set
			{
				_hasDetailHtmlReport = value;
				OnPropertyChanged("HasDetailHtmlReport");
			}
		}

		public bool HasAuditableFormula
		{
			get { return _hasAuditableFormula; }
			set
			{
				_hasAuditableFormula = value;
				OnPropertyChanged("HasAuditableFormula");
			}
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

		public BaseFormulaParser CurrentQuery
		{
			get { return _currentQuery; }
			set
			{
				_currentQuery = value;
				OnPropertyChanged("CurrentQuery");
			}
		}

		public AuditInfoViewModel AuditInfo
		{
			get { return _auditInfo; }
			private set
			{
				_auditInfo = value;
				OnPropertyChanged("AuditInfo");
			}
		}

		public FormulaInfoViewModel FormulaInfo
		{
			get { return _formulaInfo; }
			set
			{
				_formulaInfo = value;
				OnPropertyChanged("FormulaInfo");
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

		public bool ShouldShowReferenceInfo
		{
			get { return Globals.OfficeAppInfo.Name == "Microsoft PowerPoint" || Globals.OfficeAppInfo.Name == "Microsoft Word"; }
		}

		/// <summary>
		/// Each child view model is disposed and then cleared, which raises its change
		/// notification.
		/// </summary>
		public void DisposeAllVMs()
		{
			if (AuditInfo != null)
			{
				AuditInfo.Dispose();
				AuditInfo = null;
			}

			if (FormulaInfo != null)
			{
				FormulaInfo.Dispose();
				FormulaInfo = null;
			}

			if (StatusMessage != null)
			{
				StatusMessage.Dispose();
				StatusMessage = null;
			}
		}
		#endregion

		#region SDK code

		private string DeactivatedEqualsAlvatecCodeMessage
		{
			get
			{
				// The message from the current service info replaces the resource text when it is
				// present and non-empty.
				string errorMessage = Resources.DeactivatedFDSMsg;
				if (ServiceManager.CurrentServiceInfo != null && !string.IsNullOrEmpty(ServiceManager.CurrentServiceInfo.DetailDeactivatedEqFdsMsg))
				{
					errorMessage = ServiceManager.CurrentServiceInfo.DetailDeactivatedEqFdsMsg;
				}
				return errorMessage;
			}
		}
		#endregion

		#region Properties

		private System.Threading.Timer RefreshRetryTimer { get; set; }

		private bool SkipNextLoadingStatus { get; set; }
		#endregion

		/// <summary>
		/// Matches GetAuditFormulaInfo's signature so Refresh can start it with BeginInvoke.
		/// </summary>
		private delegate void RefreshDetail(BaseFormulaParser fp);
	}
}
