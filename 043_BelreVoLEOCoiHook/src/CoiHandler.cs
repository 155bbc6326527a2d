using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Threading;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.DataService;
using BelreVo.Interop.DMNative;
using BelreVo.Interop.BelreVo_API;
using BelreVo.Interop.SSLib;
using BelreVo.LEO.CoiHook.CydaDex;
using BelreVo.LEO.CoiHook.CydaDex.Audit;
using BelreVo.LEO.CoiHook.Fql;
using BelreVo.LEO.CoiHook.RefreshUtilities;
using BelreVo.Platform.Dialogs;
using BelreVo.OpenTracing;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.CellRefPicker;
using SyneTia;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using CompletionLogging = BelreVo.Utilities.Atlas.Settings.CompletionLogging;
using OpenTracing;

namespace BelreVo.LEO.CoiHook
{
	[ComVisible(true)]
	[ProgId("LEOCoiHook.CoiHandler")]
	[Guid("BEB98CC8-C837-4E88-986C-6D41E2B74F76")]
	public partial class CoiHandler : ICoiComponent
	{
		#region Audit CydaDexs

		/// <summary>
		/// Property keys for passing inputs and outputs on a COI event. RESULT is also the key that
		/// ProcessMacro and ProcessUdf use for their return values, so every handler reports its
		/// outcome through the same slot.
		/// </summary>
		private const string CoiEventSelectedCellPropertyName = "SELECTED_CELL";
		private const string CoiEventCydaDexNamePropertyName = "CYDADEX_NAME";
		private const string CoiEventCallbackPropertyName = "DATALINKID_CALLBACK";
		private const string CoiEventResultPropertyName = "RESULT";
		/// <summary>
		/// Non-null only while GetAuditableTableFormula is re-evaluating a formula cell. ProcessUdf
		/// checks this field before anything else and routes CYDADEX evaluations to it, so it must
		/// be cleared on every exit path or later evaluations would keep going to a finished audit.
		/// </summary>
		private CydaDexAuditor _tableAuditor;

		/// <summary>
		/// Determines if the given range is part of an CYDADEX.
		/// </summary>
		/// <param name="coiEvent">The COI event object.</param>
		private void IsPartofCydaDex(ICoiEvent coiEvent)
		{
			// Reads the selected cell and asks CydaDexNameInterpreter for the name it belongs to.
			// The name object is stored under CYDADEX_NAME, the key GetCydaDexAuditData reads, and
			// RESULT is true only when a name was found. Any exception sets RESULT to false and is
			// logged rather than passed back to the director.
			try
			{
				var property = coiEvent.GetProperty(CoiEventSelectedCellPropertyName) as Range;
				var name = CydaDexNameInterpreter.GetCydaDexName(property);
				coiEvent.SetProperty(CoiEventCydaDexNamePropertyName, name);
				coiEvent.SetProperty(CoiEventResultPropertyName, name != null);
			}
			catch (Exception ex)
			{
				coiEvent.SetProperty(CoiEventResultPropertyName, false);
				Log.Error("Unable to check if range is a part of an CYDADEX", ex);
			}
		}

		/// <summary>
		/// Gets the CYDADEX audit data.
		/// </summary>
		/// <param name="coiEvent">The COI event object.</param>
		private void GetCydaDexAuditData(ICoiEvent coiEvent)
		{
			try
			{
				// The as-casts give null when a property holds some other type. Whatever then
				// fails is caught below and reported as RESULT false.
				var name = coiEvent.GetProperty(CoiEventCydaDexNamePropertyName) as Microsoft.Office.Interop.Excel.Name;
				var property = coiEvent.GetProperty(CoiEventSelectedCellPropertyName) as Range;
				var datalinkFetchCallbackTraced = GetDatalinkDataFetchCallbackTraced(name, property);

				// Only a callback is returned. The datalink keys are fetched later, when the
				// caller invokes it. RESULT false tells the caller that no callback could be
				// built.
				coiEvent.SetProperty(CoiEventCallbackPropertyName, datalinkFetchCallbackTraced);
				coiEvent.SetProperty(CoiEventResultPropertyName, datalinkFetchCallbackTraced != null);
			}
			catch (Exception ex)
			{
				coiEvent.SetProperty(CoiEventResultPropertyName, false);
				Log.Error("Unable to get CYDADEX audit data", ex);
			}
		}

		/// <summary>
		/// Gets a function that will return datalink keys.
		/// </summary>
		/// <param name="name">The name object for the clicked CYDADEX.</param>
		/// <param name="auditCell">The audit cell.</param>
		/// <returns>A callback function.</returns>
		private Func<Dictionary<string, string>> GetDatalinkDataFetchCallbackTraced(Microsoft.Office.Interop.Excel.Name name, Range auditCell)
		{
			try
			{
				// Building the fetch already runs the audit re-evaluation through
				// GetDatalinkDataFetch; only the final data fetch is deferred. A null fetch is
				// turned into an exception so that the general catch logs it and null is returned.
				var fetch = GetDatalinkDataFetch(name, auditCell);
				if (fetch == null) throw new NullReferenceException("Datalink fetch is null");
				// The wrapper opens a tracing span tagged with user details around each fetch. The
				// finally sends telemetry whether the fetch returns or throws, and any exception
				// still reaches whoever invokes the callback.
				Func<Dictionary<string, string>> fetchCallback = () =>
				{
					try
					{
						using (OtExtensions.InitSpan("GetDatalinkData")
							.WithTag("cydadex.user", UserInformation.UserName)
							.WithTag("cydadex.serial", UserInformation.Serial)
							.WithTag("cydadex.fendemex_version", UserInformation.FendemexVersion)
							.StartActive())
						{
							return fetch();
						}
					}
					finally
					{
						Tracing.SendTelemetry();
					}
				};

				return fetchCallback;
			}
			catch (InvalidOperationException error)
			{
				// log and exit
				Log.Info("Invalid operation to get audit information", error);
			}
			catch (Exception error)
			{
				Log.Error("Unable to get a traced datalink fetch callback", error);
			}

			// Reached after either catch. InvalidOperationException is logged only at info level;
			// GetDatalinkDataFetch raises it when the user clicks the formula cell itself, which
			// is an expected non-auditable case rather than a failure.
			return null;
		}

		/// <summary>
		/// Gets a function that will return datalink keys.
		/// </summary>
		/// <param name="name">The name object for the clicked CYDADEX.</param>
		/// <param name="auditCell">The audit cell.</param>
		/// <returns>A callback function.</returns>
		private Func<Dictionary<string, string>> GetDatalinkDataFetch(Microsoft.Office.Interop.Excel.Name name, Range auditCell)
		{
			// A coordinator is created for each call from the shared Excel wrapper. It is used
			// only at the end, to turn a validated audit object into the fetch function.
			var coordinator = new CydaDexCoordinator(_excel);
			Range formulaCell = CydaDexNameInterpreter.GetFormulaCellFromName(name, auditCell.Worksheet);

			// Both addresses use A1 style with the other arguments left at their defaults, so the
			// same cell gives identical strings, for example "$B$4" and "$B$4". When they match,
			// the clicked cell is the formula cell and the request is refused.
			var auditCellAddress = auditCell.Address[Type.Missing, Type.Missing, XlReferenceStyle.xlA1, Type.Missing, Type.Missing];
			var formulaCellAddress = formulaCell.Address[Type.Missing, Type.Missing, XlReferenceStyle.xlA1, Type.Missing, Type.Missing];
			if (auditCellAddress == formulaCellAddress)
			{
				throw new InvalidOperationException("CydaDex formula cell is not auditable");
			}

			// A null result means the re-evaluation did not produce a usable audit object.
			// GetAuditableTableFormula has already logged the detailed reason, so null is simply
			// passed up.
			var auditableTableFormula = GetAuditableTableFormula(formulaCell, auditCell);
			if (auditableTableFormula == null)
			{
				Log.Error("AuditableCydaDexFormula is null.");
				return null;
			}

			return coordinator.GetAuditInformation(auditableTableFormula);
		}

		/// <summary>
		/// Gets the auditable table formula.
		/// </summary>
		/// <param name="formulaCell">The range with the =FDS formula that marks the CYDADEX.</param>
		/// <returns>The audit properties.</returns>
		/// <remarks>
		/// The function only creates the auditable table formula if the range's parent 
		/// is currently invoked by another =FDS formula.
		/// </remarks>
		private AuditableCydaDexFormula GetAuditableTableFormula(Range formulaCell, Range auditCell)
		{
			// The lambda below assigns this variable while formulaCell.Dirty() runs, so the
			// variable lives outside the lambda and is read only after the evaluation has
			// finished.
			AuditableCydaDexFormula auditableTable = null;
			// These are nullable so that the finally block restores only settings that were
			// actually read. If an exception occurs before they are captured, the calculation mode
			// and saved flag are left alone.
			XlCalculation? oldAutoCalculationMode = null;
			bool? oldSavedState = null;
			try
			{
				var formulaCellFormula = new ExcelFormula(formulaCell.SafeGetFormula());
				var formulaCellAddress = formulaCell.SafeGetAddress(includeWorkbook: true);

				// This is a plain substring test on the formula text, so any formula containing
				// CYDADEX passes.
				if (!formulaCellFormula.Formula.Contains("CYDADEX"))
				{
					var message = $"Cannot create a(n) {typeof(AuditableCydaDexFormula)} for non-CYDADEX formulas in {formulaCellAddress}";
					throw new InvalidOperationException(message);
				}

				// Guard against re-entry. An audit requested while another is in progress is
				// refused instead of replacing the active auditor and losing its routing.
				if (_tableAuditor != null)
				{
					throw new InvalidOperationException("Unable to audit when _tableAuditor is already non-null");
				}

				// This callback only runs while _tableAuditor is non-null. During that time
				// ProcessUdf sends every CYDADEX evaluation to the auditor instead of the
				// refresher. It builds the audit object only when Excel's caller is the formula
				// cell being audited, so other CYDADEX cells recalculated in the meantime are
				// ignored.
				Func<ICoiEvent, string> processAuditableCydaDex = coiEvent =>
				{
					Range invokedSelectedCell = _excel.Caller;
					if (invokedSelectedCell.SafeGetAddress() != formulaCell.SafeGetAddress())
					{
						Log.Error("Unable to process an auditable cydadex because the invoked range (" +
							invokedSelectedCell.SafeGetAddress() + ") has a different address than the cell invoked to process the cydadex (" +
							formulaCell.SafeGetAddress() + ").");
						return null;
					}

					// The evaluating event is captured together with both cells to build the audit
					// object. The object is placed in the outer variable rather than returned, and
					// the cell receives the auditor's FormulaResult as its value.
					auditableTable = new AuditableCydaDexFormula(formulaCell, auditCell, coiEvent);
					return _tableAuditor.FormulaResult;
				};

				// Assigning the field is what switches ProcessUdf into audit routing. From here
				// until the finally clears it, every CYDADEX evaluation reaches
				// processAuditableCydaDex.
				_tableAuditor = new CydaDexAuditor(formulaCell, processAuditableCydaDex);

				// We need to store the current state of the calculation mode and prevent the user
				// from saving while we're doing the formula's evaluation in automatic mode in case
				// we're in manual mode. We need to do this because setting the vlaidity data doesn't
				// work properly in manual mode. Additionally, we don't want to cause the workbook
				// to be marked dirty while the auto-recalculation settings are modified.
				oldAutoCalculationMode = _excel.Calculation;
				_excel.Calculation = XlCalculation.xlCalculationAutomatic;
				// The saved flag is captured so the finally can write it back. The forced
				// recalculation and the mode switch then do not leave the workbook looking changed
				// to the user.
				oldSavedState = _excel.ActiveWorkbook.Saved;

				// Evaluation happens synchronously here and runs processAuditableCydaDex. If the
				// caller check fails, auditableTable stays null and validation returns null.
				formulaCell.Dirty();

				// Validation rejects a null object, an object built for a different address, and
				// an object whose input type is Set. The address check is an exact string
				// comparison against the workbook-qualified address captured above.
				return ValidateAndGetAuditableCydaDexFormula(auditableTable, formulaCellAddress);
			}
			catch (Exception ex)
			{
				// The addresses are recomputed because the earlier variables are scoped to the try
				// block. Any failure while building, evaluating or validating ends here and
				// returns null.
				var formulaCellAddr = formulaCell.SafeGetAddress(includeWorkbook: true);
				var auditCellAddr = auditCell.SafeGetAddress(includeWorkbook: true);
				Log.Error($"Could not get a valid {typeof(AuditableCydaDexFormula)} for an audit cell in {auditCellAddr} that is referring to formula cell in {formulaCellAddr}", ex);
				return null;
			}
			finally
			{
				// This is cleared first on every path, including failures. Otherwise later
				// CYDADEX evaluations would keep going to the auditor.
				_tableAuditor = null;

				// Only set the calculation mode to what it was before and let the user save again after
				// the auditable data object has been created.
				if (oldAutoCalculationMode != null)
				{
					// The calculation mode is restored before the saved flag, so the flag written
					// last is the one that remains.
					_excel.Calculation = oldAutoCalculationMode.Value;
				}

				if (oldSavedState != null)
				{
					_excel.ActiveWorkbook.Saved = oldSavedState.Value;
				}
			}
		}

		/// <summary>
		/// Validates the specified AuditableCydaDexFormula object.
		/// </summary>
		/// <param name="auditableCydaDexFormula">An AuditableCydaDexFormula.</param>
		/// <param name="formulaCellAddress">The address of the cell with the =CYDADEX formula.</param>
		/// <returns>The AuditableCydaDexFormula if all validations pass, null otherwise.</returns>
		private AuditableCydaDexFormula ValidateAndGetAuditableCydaDexFormula(AuditableCydaDexFormula auditableCydaDexFormula, string formulaCellAddress)
		{
			if (auditableCydaDexFormula == null)
			{
				Log.Warn($"Was not able to create a non-null {typeof(AuditableCydaDexFormula)}.");
				return null;
			}

			// Compares the object's address with the workbook-qualified formula cell address. An
			// audit object built for another cell is therefore discarded even though it is
			// non-null.
			if (auditableCydaDexFormula.Address != formulaCellAddress)
			{
				Log.Warn($"Unable to audit cell that is using an {typeof(AuditableCydaDexFormula)} in {auditableCydaDexFormula.Address}.");
				return null;
			}

			// Identifiers may be null. In that case the ?. comparison is false, this check passes
			// and the object is returned.
			if (auditableCydaDexFormula.Identifiers?.Type == CydaDex.DynamicInput.InputType.Set)
			{
				Log.Warn("Cannot audit cell that is referring to a set type table.");
				return null;
			}

			return auditableCydaDexFormula;
		}
		#endregion

		/// <summary>
		/// Static, so it is shared across instances. It is set only for the duration of
		/// RefreshUsingTableRefresher, and ProcessUdf hands CYDADEX and FDSREPORT evaluations to it
		/// only while it is non-null and reports that formula type as one to refresh.
		/// </summary>
		private static CydaDexRefresher _tableRefresher;

		private void RefreshAllCydaDexs(ICoiEvent evt)
		{
			RefreshUsingTableRefresher(Constants.RefreshScope.Workbook, evt);
		}

		private void RefreshCydaDexsInWorksheet(ICoiEvent evt)
		{
			RefreshUsingTableRefresher(Constants.RefreshScope.Worksheet, evt);
		}

		private void RefreshCydaDexsInSelection(ICoiEvent evt)
		{
			RefreshUsingTableRefresher(Constants.RefreshScope.Selection, evt);
		}

		private void RefreshUsingTableRefresher(Constants.RefreshScope scope, ICoiEvent evt)
		{
			// A new refresher is built for each request from the director, the operation id, the
			// event and the filter setting, which is read from the registry once at class load.
			using (var opId = new ManagedOperationId())
			{
				_tableRefresher = new CydaDexRefresher(_director, opId.Value, evt, _shouldUnapplyCydaDexFilters);
				_tableRefresher.RefreshCydaDexs(scope);

				// Copies the refresher's cancel decision into the harmonized end parameters.
				// PerformAndLogHarmonizedAction reads that same field in its finally when it ends
				// the completion log.
				_harmonizedCompletionLoggerEndParams.CancelLog = _tableRefresher.CancelHarmonizedCompletionLog;

				// Clearing the field makes CYDADEX evaluations outside this refresh return #CALC.
				_tableRefresher = null;
			}
		}

		#region CydaDex Page Upload/File Transfer

		/// <summary>
		/// These flags allow only one upload dialog and one download dialog at a time. They are set
		/// just before a dialog is shown and cleared by the matching Closed handler.
		/// </summary>
		private bool _isFileTransferDownloadOpened;
		private bool _isFileTransferUploadOpened;
		private const string FileTransferAppName = "File Transfer";
		private const string PdsAppName = "PRIVATE DATABASE SERVICE";
		private const string FileTransferPersonalDir = "PERSONAL:";

		private static void LaunchCydaDexBuilder(ICoiEvent evt)
		{
			try
			{
				IntPtr activeOfficeWindow;
				OfficeWindow.GetActiveOfficeWindow(_director, out activeOfficeWindow);
				// The builder is given the active Office window as its owner and shown modally, so
				// this call returns only after the dialog closes. Exceptions are logged and not
				// shown to the user.
				var cydaDexBuilder = new CydaDexBuilder.CydaDexBuilder(_excel, _director, activeOfficeWindow);

				WinApi.SetWindowOwner(cydaDexBuilder, activeOfficeWindow);

				cydaDexBuilder.ShowModalDialog();
			}
			catch (Exception e)
			{
				Log.Error("Error launching CydaDex Builder", e);
			}
		}

		private void UploadCurrentWorkbook(ICoiEvent coiEvent)
		{
			// The full path is captured before the workbook is closed with its auto-close macro.
			// The upload application then runs, and the workbook is reopened from the same path
			// with its auto-open macro.
			Action<Workbook> executeUpload = activeWorkbook =>
			{
				var fullFileName = activeWorkbook.FullName;
				CloseWorkbookWithAutoCloseMacro(activeWorkbook);
				var olName = Path.GetFileNameWithoutExtension(fullFileName);
				// Example: for C:\work\Model.xlsx the online name is "Model", which gives
				// "COMMAND=DO_UPLOAD_DIALOG, PC_DATABASE=C:\work\Model.xlsx,
				// ONLINE_DATABASE=Model,PARENT=…", with the last part supplied by ParentArgs.
				var args = $"COMMAND=DO_UPLOAD_DIALOG, PC_DATABASE={fullFileName}, ONLINE_DATABASE={olName},{ParentArgs}";
				RunOnlineApplication(PdsAppName, args);
				OpenWorkbookWithAutoOpenMacro(fullFileName);
			};
			UploadWorkbook(executeUpload);
		}

		private void FileTransferPersonal(ICoiEvent coiEvent)
		{
			// Same close, transfer and reopen pattern as UploadCurrentWorkbook, but through
			// FileTransfer with the PERSONAL: target and without running auto macros.
			Action<Workbook> executeUpload = activeWorkbook => FileTransfer(activeWorkbook, FileTransferPersonalDir);
			UploadWorkbook(executeUpload);
		}

		private void FileTransferUpload(ICoiEvent coiEvent)
		{
			FileTransferImpl(FileTransferActions.Upload);
		}

		private void FileTransferDownload(ICoiEvent coievent)
		{
			FileTransferImpl(FileTransferActions.Download);
		}
		/// <summary>
		/// Each Closed handler clears its own flag and detaches itself. The next request of that
		/// kind can then open a new dialog, and the old dialog no longer holds a reference to this
		/// handler.
		/// </summary>
		private void OnFileTransferDownloadClose(object sender, EventArgs e)
		{
			_isFileTransferDownloadOpened = false;
			((HtmlDialog)sender).Closed -= OnFileTransferDownloadClose;
		}
		private void OnFileTransferUploadClose(object sender, EventArgs e)
		{
			_isFileTransferUploadOpened = false;
			((HtmlDialog)sender).Closed -= OnFileTransferUploadClose;
		}
		private void FileTransferImpl(FileTransferActions action)
		{
			// Goes online first. If authentication fails or the user cancels, no dialog opens and
			// only an error is logged.
			if (!StandaloneUtilities.GetOnline())
			{
				Log.Error("Authentication failed, possibly due to user cancel");
			}
			else
			{
				// && binds tighter than ||, so the condition reads (Upload and an upload dialog is
				// open) or (Download and a download dialog is open). A repeat request for a dialog
				// that is already open is ignored without any message.
				if (action == FileTransferActions.Upload && _isFileTransferUploadOpened
				    ||
				    action == FileTransferActions.Download && _isFileTransferDownloadOpened)
				{
					return;
				}
				try
				{
					var dialog = new HtmlDialog();
					dialog.Service = "file-transfer-dialog";
					// The dialog route is the lower-cased action name, so Upload gives "upload"
					// and Download gives "download".
					dialog.Url = action.ToString().ToLowerInvariant();

					IntPtr owner;
					OfficeWindow.GetActiveOfficeWindow(_director, out owner);
					dialog.Owner = owner;
					// The flag is set and the Closed handler attached before ShowWinForm, so both
					// are in place however soon the dialog closes.
					if (action == FileTransferActions.Upload)
					{
						_isFileTransferUploadOpened = true;
						dialog.Closed += OnFileTransferUploadClose;
					}
					else
					{
						_isFileTransferDownloadOpened = true;
						dialog.Closed += OnFileTransferDownloadClose;
					}

					dialog.ShowWinForm();
				}
				catch (Exception e)
				{
					Log.Error("Error launching file-transfer-dialog in HTMLDialog: ", e);
				}
			}
		}

		private void DataCentralUpload(ICoiEvent coievent)
		{
			try
			{
			    // Passing -1 lets any process take the foreground, so the application opened
			    // through the URI below can bring its window to the front.
			    WinApi.AllowSetForegroundWindow(-1);
				Process.Start("syvarel://BELREVO/Data Central 2?_COMMAND=OPEN_UPL_DLG");
			}
			catch (Exception e)
			{
				Log.Error("Error launching Data Central Upload: ", e);
			}
		}

		private void UploadWorkbook(Action<Workbook> executeUpload)
		{
			// If going online fails, no upload happens and Excel's Interactive setting is never
			// touched.
			if (!_fendemex.GetOnline())
				return;

			// The variable holds the Interactive setting, despite its name. Interactive is
			// switched off for the save, close and reopen, and the finally restores it even when
			// the upload throws.
			var oldDisplayAlerts = true;
			try
			{
				oldDisplayAlerts = _excel.Interactive;
				_excel.Interactive = false;
				// A null workbook means it was read-only, after an error dialog was shown, or
				// SyncSave did not succeed. The upload is then skipped, but Interactive is still
				// restored.
				Workbook activeWorkbook = InitWorkbookForUpload(_autoSave);
				if (activeWorkbook == null) { return; }

				executeUpload(activeWorkbook);
			}
			finally
			{
				_excel.Interactive = oldDisplayAlerts;
			}
		}

		private static Workbook InitWorkbookForUpload(bool autoSave)
		{
			var currentWorkbook = _excel.ActiveWorkbook;
			if (currentWorkbook.ReadOnly)
			{
				CustomDialog.ShowError(Properties.Resources.ReadOnlyError);
				return null;
			}

			// SyncSave receives the AutoSave registry setting. A false result stops the upload
			// before anything is closed.
			if (!_excel.SyncSave(autoSave))
			{
				return null;
			}

			return currentWorkbook;
		}

		private static void FileTransfer(Workbook activeWorkbook, string dir)
		{
			string fullName = activeWorkbook.FullName;

			activeWorkbook.Close();
			// Example: with dir "PERSONAL:" the arguments are command=upload,pc_file =
			// "C:\work\Model.xlsx", fds_lib=PERSONAL:, followed by the PARENT entry. The workbook
			// is closed without auto macros and reopened with a plain Workbooks.Open.
			string argsCsv = $"command=upload,pc_file = \"{fullName}\", fds_lib={dir}," + ParentArgs;
			RunOnlineApplication(FileTransferAppName, argsCsv);
			_excel.Workbooks.Open(fullName);
		}

		private static Workbook OpenWorkbookWithAutoOpenMacro(string workbookName)
		{
			// Alerts are disabled while the workbook opens and its auto-open macro runs, and are
			// restored on dispose. The opened workbook is returned to the caller.
			using (new ExcelDisableDisplayAlerts(_excel))
			{
				Workbook processedWorkbook = _excel.Workbooks.Open(workbookName);
				TryRunAutoMacros(processedWorkbook, XlRunAutoMacro.xlAutoOpen);
				return processedWorkbook;
			}
		}

		private static void CloseWorkbookWithAutoCloseMacro(Workbook workbook)
		{
			// The workbook is activated first. Its auto-close macro then runs and the workbook
			// closes, both with alerts suppressed.
			workbook.Activate();
			using (new ExcelDisableDisplayAlerts(_excel))
			{
				TryRunAutoMacros(workbook, XlRunAutoMacro.xlAutoClose);
				workbook.Close();
			}
		}

		/// <summary>
		/// Any error raised by the macro is swallowed, so a failing macro cannot stop the
		/// close-and-reopen sequences that call this helper.
		/// </summary>
		private static void TryRunAutoMacros(Workbook workbook, XlRunAutoMacro macro)
		{
			try
			{
				workbook.RunAutoMacros(macro);
			}
			catch
			{
				// Errors could be any vba errors, ignore and do nothing
			}
		}

		private static string ParentArgs
		{
			get
			{
				// Example: when Excel has a window handle, the handle of its last active popup is
				// passed as the parent, such as "PARENT=655432". With no window, the result is
				// "PARENT=0".
				var hwnd = _excel.Hwnd;
				uint parent = 0;
				if (hwnd.ToInt32() != 0)
				{
					// if Excel window appears on top of Excel Worker, set Excel worker as parent
					// so that Excel is not hidden behind file transfer dialog
					parent = (uint)WinApi.GetLastActivePopup(hwnd).ToInt32();
				}
				return $"PARENT={parent}";
			}
		}

		#endregion

		#region DataDownloading

		/// <summary>
		/// Message texts used by the data-downloading code. The {0} placeholders are filled by
		/// string.Format at the call sites.
		/// </summary>
		private const string DataDownloadingViaService = "Data downloading via service";
		private const string DataDownloadingViaRunApp = "Data downloading via run online application";
		private const string DataDownloadingErrMsgDownlServiceUnavailableFormat = "DD service unavailable: '{0}'";
		private const string DataDownloadingErrMsgExcel4NotSupported = "Excel4 format is not supported in data downloading.";
		private const string DataDownloadingErrMsgFailedToSaveFile = "Failed to save file and proceed with data download.";
		private const string DataDownloadingErrMsgGenericExceptionFormat = "An error has occurred while Data Downloading. {0}";
		private const string DataDownloadingErrMsgNoActiveWorkbook = "No active Workbook to download in Excel";
		private const string DataDownloadingErrMsgNoFallback = "Downl service is not available and there was no possible fallback.";
		private const string DataDownloadingErrMsgProcessDataFileFormat = "Failed to process data file '{0}'.";
		private const string DataDownloadingErrMsgReadonlyActiveWorkbook = "Could not proceed with data downloading because the active Workbook is read only.";
		private const string DataDownloadingWrnMsgBadWorkbookNameFormat = "The result workbook name is {0}.";
		private const string DataDownloadingWrnMsgResultTypeInvalid = "Data downloading result type is invalid.";

		/// <summary>
		/// Builds the data file name from the template file name. Base names shorter than four
		/// characters get the prefix DATA_ and longer ones get D_, and the prefix is applied to the
		/// whole name, extension included. Example: "ab.xls" gives "DATA_ab.xls" and "Model.xlsx"
		/// gives "D_Model.xlsx". A null or empty name, or one that is only an extension such as
		/// ".xlsx", gives an empty string.
		/// </summary>
		private static string GetDataFileName(string templateFileName)
		{
			if (string.IsNullOrEmpty(templateFileName))
			{
				return string.Empty;
			}

			string tname = Path.GetFileNameWithoutExtension(templateFileName);
			if (string.IsNullOrEmpty(tname))
			{
				return string.Empty;
			}

			return string.Format(tname.Length < 4 ? @"DATA_{0}" : @"D_{0}", templateFileName);
		}

		private static void ProcessDataFile(string workbookFullFileName)
		{
			// Trimming comes first, so a whitespace-only name counts as empty and " false " is
			// caught by the case-insensitive FALSE check. Both cases log a warning and open
			// nothing.
			workbookFullFileName = workbookFullFileName.Trim();
			if(string.IsNullOrEmpty(workbookFullFileName))
			{
				Log.Warn(string.Format(DataDownloadingWrnMsgBadWorkbookNameFormat, "Empty"));
				return;
			}
			if (string.Compare(workbookFullFileName, "FALSE", StringComparison.OrdinalIgnoreCase) == 0)
			{
				Log.Warn(string.Format(DataDownloadingWrnMsgBadWorkbookNameFormat, "FALSE"));
				return;
			}

			try
			{
				// Screen updating and alerts are suppressed while the file is opened, its
				// auto-open macro runs, hyperlink styles are applied and the file is saved. A COM
				// error is logged with the file name and rethrown to DataDownloading, which shows
				// it to the user.
				using (new ExcelDisableScreenUpdate(_excel))
				using (new ExcelDisableDisplayAlerts(_excel))
				{
					Workbook processedWb = OpenWorkbookWithAutoOpenMacro(workbookFullFileName);
					if (processedWb == null)
					{
						return;
					}

					// Hyperlink styles are applied through the application wrapper, but only the
					// processed workbook is saved afterwards.
					_excel.ApplyHyperlinkStylesToBelreVoLinks();
					processedWb.Save();
				}
			}
			catch (COMException ex)
			{
				Log.Error(string.Format(DataDownloadingErrMsgProcessDataFileFormat, workbookFullFileName), ex);
				throw;
			}
		}

		private static void ProcessDataDownloadResults(object ddResult, string workbookFullName)
		{
			// The download result can be a single path string, an array of paths, or anything
			// else. For anything else, the original workbook is reopened with its auto-open macro
			// and a warning is logged. For a string or an array, the original is reopened through
			// OpenWorkbook with a normal load.
			string singleDataFileInDDResult = ddResult as string;
			object[] multipleDataFilesInDDResult = ddResult as object[];
			if (singleDataFileInDDResult == null && multipleDataFilesInDDResult == null)
			{
				OpenWorkbookWithAutoOpenMacro(workbookFullName);
				Log.Warn(DataDownloadingWrnMsgResultTypeInvalid);
				return;
			}

			_excel.OpenWorkbook(workbookFullName, XlCorruptLoad.xlNormalLoad);
			if (singleDataFileInDDResult != null)
			{
				// Old version of DD might return a boolean as string (TRUE or FALSE)
				singleDataFileInDDResult = singleDataFileInDDResult.Trim();
				// Empty strings, "TRUE" and "FALSE" are skipped. This comparison is ordinal and
				// case-sensitive, while ProcessDataFile's own FALSE check ignores case.
				if (!string.IsNullOrEmpty(singleDataFileInDDResult)
					&& string.CompareOrdinal(singleDataFileInDDResult, "TRUE") != 0
					&& string.CompareOrdinal(singleDataFileInDDResult, "FALSE") != 0)
				{
					ProcessDataFile(singleDataFileInDDResult);
				}
			}
			else
			{
				// In single-document-interface Excel the paths are processed in reverse order. The
				// array is reversed in place before the loop.
				if(_excel.IsSingleDocumentInterface)
				{
					Array.Reverse(multipleDataFilesInDDResult);
				}

				// Each element is converted with ToString. A COM failure in ProcessDataFile is
				// rethrown, which stops the loop and leaves any later files unprocessed.
				foreach (var dataFile in multipleDataFilesInDDResult)
				{
					ProcessDataFile(dataFile.ToString());
				}
			}
		}

		private void DataDownloading(ICoiEvent coiEvent)
		{
			try
			{
				using (new LoggingTimer("Data downloading"))
				{
					// Checks run in a fixed order: there is an active workbook, it is not
					// read-only, it is not in Excel 4 format, and it saves successfully. Each
					// failure logs, shows a dialog where one is coded, and returns before anything
					// is closed.
					Workbook activeWb = _excel.ActiveWorkbook;
					if (activeWb == null)
					{
						Log.Warn(DataDownloadingErrMsgNoActiveWorkbook);
						return;
					}

					if (activeWb.ReadOnly)
					{
						Log.Warn(DataDownloadingErrMsgReadonlyActiveWorkbook);
						CustomDialog.ShowError(Properties.Resources.WorkbookReadOnlyErrMsg);
						return;
					}

					if (activeWb.FileFormat == XlFileFormat.xlExcel4)
					{
						Log.Error(DataDownloadingErrMsgExcel4NotSupported);
						CustomDialog.ShowError(Properties.Resources.FileFormatNotSupportErrMsg);
						return;
					}

					if (!_excel.SyncSave(_autoSave))
					{
						Log.Warn(DataDownloadingErrMsgFailedToSaveFile);
						return;
					}

					// Backup sate of Excel application and active workbook
					string activeWbName = activeWb.Name;
					string activeWbFullName = activeWb.FullName;

					// The derived data file name is computed from the short name. The active
					// workbook is closed, and that data file is closed too if a name was derived.
					string workbookToDownload = GetDataFileName(activeWbName);
					using (new LeoExcelApp.UnsafeExcel())
					{
						_excel.CloseWorkbook(activeWbName, false);
						if (!string.IsNullOrEmpty(workbookToDownload))
						{
							_excel.CloseWorkbook(workbookToDownload, false);
						}
					}

					// An empty full path means there is no file to send to the download service.
					// The method returns at this point, and the active workbook has already been
					// closed.
					if (string.IsNullOrEmpty(activeWbFullName))
					{
						return;
					}

					using (new ExcelDisableDisplayAlerts(_excel))
					{
						object ddResult;
						using (new LoggingTimer(DataDownloadingViaService))
						using (new UsageLoggingTimer($"Downloading Data in {_excel.ActiveWorkbookName}", _director.Context.AppName, _director.Context.AppVersion, "CoiMetric"))
						{
							var dataDownloadingService = new DataDownloadingServiceClass();
							// The download service receives the saved path. Its result goes to
							// ProcessDataDownloadResults, which reopens the workbook and processes
							// the returned data files.
							ddResult = dataDownloadingService.DataDownload(activeWbFullName, null, null, default(RefreshType));
						}

						using (new LoggingTimer("Data downloading process data download results"))
						{
							ProcessDataDownloadResults(ddResult, activeWbFullName);
						}
					}
				}
			}
			catch (COMException ex)
			{
				// Only COMException is handled here, with a log entry and an error dialog. Any
				// other exception goes up to ProcessCommand's catch and is only logged.
				Log.Error(string.Format(DataDownloadingErrMsgGenericExceptionFormat, string.Empty), ex);

				CustomDialog.ShowError(
					string.Format(Properties.Resources.DataDownloadingErrMsgGenericExceptionHelpFormat, string.Format("\r\n{0}", ex.Message)));
			}
		}
		#endregion

		#region Harmonized Refresh
		/// <summary>
		/// Registry-backed properties. Every get reads the registry, so each use sees the current
		/// value, and every set writes to the registry at once.
		/// </summary>
		private bool _disableFqlHealthCheck
		{
			get { return RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", @"DeactivateIsFQLAliveCheck", false); }
			set { RegistryHelper.SetRegistryBoolSetting("OfficeIntegration", @"DeactivateIsFQLAliveCheck", value); }
		}
		private bool _deactivationTooltips
		{
			get { return RegistryHelper.GetRegistryBoolSetting("Excel Link", @"DeactivationTooltips", false); }
			set { RegistryHelper.SetRegistryBoolSetting("Excel Link", @"DeactivationTooltips", value); }
		}
		/// <summary>
		/// Shared between PerformAndLogHarmonizedAction and the code it runs. The method replaces
		/// it before each action, the action may set CancelLog, and the method's finally reads it.
		/// </summary>
		private CompletionLogging.OperationEndParams _harmonizedCompletionLoggerEndParams = new CompletionLogging.OperationEndParams();
		/// <summary>
		/// Read once when the class is first used. Later changes to this registry value are not
		/// seen by this field.
		/// </summary>
		private static bool _shouldUnapplyCydaDexFilters = RegistryHelper.GetRegistryBoolSetting("Excel Link", @"UnapplyCydaDexRefreshFilters", true);

		#region Harmonized Refresh Setting Groups
		/// <summary>
		/// Completion logs for these action IDs are always cancelled, because IsOperationToNotLog
		/// makes CancelLog true for them whatever the action set.
		/// </summary>
		private static readonly List<string> _operationsNotToLog = new List<string>
		{
			"LEO.RefreshAllCydaDexs",
			"LEO.RefreshCydaDexsInWorksheet",
			"LEO.RefreshCydaDexsInSelection",
		};

		/// <summary>
		/// Each flag, when set in the registry, skips one step of HarmonizedRefreshImpl. They
		/// default to false, so every step runs unless it has been disabled.
		/// </summary>
		private bool _disableCydaDexInHarmonize => RegistryHelper.GetRegistryBoolSetting("Excel Link", @"DisableCydaDexInHarmonize", false);
		private bool _disableEqualsFdsInHarmonize => RegistryHelper.GetRegistryBoolSetting("Excel Link", @"DisableEqualsFdsInHarmonize", false);
		private bool _disableActiveGraphInHarmonize => RegistryHelper.GetRegistryBoolSetting("Excel Link", @"DisableActiveGraphInHarmonize", false);
		private bool _disableQuickReportInHarmonize => RegistryHelper.GetRegistryBoolSetting("Excel Link", @"DisableQuickReportInHarmonize", false);
		private bool _disableTLUsageInHarmonize => RegistryHelper.GetRegistryBoolSetting("Excel Link", @"DisableTLUsageInHarmonize", false);
		private bool _disableActiveFieldsInHarmonize => RegistryHelper.GetRegistryBoolSetting("Excel Link", @"DisableActiveFieldsInHarmonize", false);

		/// <summary>
		/// Base launch arguments. LaunchIdentifierLookup copies them into a new dictionary before
		/// adding OWNER_HWND, so this shared instance is never modified.
		/// </summary>
		private static readonly Dictionary<string, string> IdentifierLookup4Args = new Dictionary<string, string>
		{
			{ "IL_VERSION", "IL4" },
			{ "PRESET", "OFFICE" }
		};
		#endregion

		/// <summary>
		/// Each action gets fresh end parameters and its own completion log entry. The action runs
		/// inside try, and the finally always ends the entry, even when the action throws; the
		/// exception still propagates to the caller.
		/// </summary>
		private void PerformAndLogHarmonizedAction(string actionId, System.Action harmonizedRefreshAction)
		{
			_harmonizedCompletionLoggerEndParams = new CompletionLogging.OperationEndParams();
			var harmonizedCompletionLogger = new CompletionLogging.SafeCompletionLogger();
			var logFileIdentifier = harmonizedCompletionLogger.Start(actionId + "|LEOCoiHook.CoiHandler");

			try
			{
				harmonizedRefreshAction();
			}
			finally
			{
				// The JSON carries only CancelLog. Example: an action ID in _operationsNotToLog
				// always gives true; otherwise it is whatever the action set, such as true when
				// RefreshFdsImpl finds no formulas during a harmonized refresh.
				var jsonFormattedEndParams = JsonConvert.SerializeObject(new CompletionLogging.OperationEndParams
				{
					CancelLog = _harmonizedCompletionLoggerEndParams.CancelLog || IsOperationToNotLog(actionId)
				});

				harmonizedCompletionLogger.End(logFileIdentifier, jsonFormattedEndParams);
			}
		}

		private bool IsOperationToNotLog(string actionId)
		{
			return _operationsNotToLog.Contains(actionId);
		}

		private void HarmonizedRefreshWorkbook(ICoiEvent evt)
		{
			HarmonizedRefreshImpl(evt.ActionID, Constants.RefreshScope.Workbook);
		}

		private void HarmonizedRefreshWorksheets(ICoiEvent evt)
		{
			HarmonizedRefreshImpl(evt.ActionID, Constants.RefreshScope.Worksheet);
		}

		private void HarmonizedRefreshSelection(ICoiEvent evt)
		{
			HarmonizedRefreshImpl(evt.ActionID, Constants.RefreshScope.Selection);
		}

		/// <summary>
		/// The APW handlers do nothing while Excel is in cell edit mode. Otherwise they run one
		/// workbook refresh under a progress meter, and any exception is only logged.
		/// </summary>
		private void ApwAgRefreshWorkbook(ICoiEvent evt)
		{
			try
			{
				using (new LoggingTimer("APW AG refresh workbook"))
				{
					if (_excel.CheckEditModeAndNotify("AG refresh"))
					{
						return;
					}

					using (new HarmonizedProgressMeter(CoiDirectorInternal, "Refreshing ActiveGraphs"))
					{
						RefreshActiveGraphs(Constants.RefreshScope.Workbook);
					}
				}
			}
			catch (Exception ex)
			{
				Log.Error("APW AG refresh workbook failed", ex);
			}
		}

		private void ApwAfRefreshWorkbook(ICoiEvent evt)
		{
			try
			{
				using (new LoggingTimer("APW AF refresh workbook"))
				{
					if (_excel.CheckEditModeAndNotify("AF refresh"))
					{
						return;
					}

					using (new HarmonizedProgressMeter(CoiDirectorInternal, "Refreshing ActiveFields"))
					{
						RefreshActiveFields(Constants.RefreshScope.Workbook);
					}
				}
			}
			catch (Exception ex)
			{
				Log.Error("APW AF refresh workbook failed", ex);
			}
		}

		/// <summary>
		/// The harmonized steps run in this order: ActiveFields (or a stale-data notice when that
		/// feature is inactive), QuickReport, template library usage, CYDADEX, =FDS, then
		/// ActiveGraphs. Each step can be skipped by its registry flag, and the ActiveFields,
		/// CYDADEX, =FDS and ActiveGraphs steps are each wrapped in their own completion log.
		/// </summary>
		private void HarmonizedRefreshImpl(string actionId, Constants.RefreshScope scope)
		{
			try
			{
				using (var oId = new ManagedOperationId())
				{
					// The tracker is stored in the shared field. RefreshFds reuses a tracker it
					// finds already set instead of creating and sending its own, so one usage log
					// covers the whole harmonized refresh.
					_refreshMetricTracker = GetRefreshMetricTracker(actionId, scope, isHarmonizedRefresh: true, operationId: oId.Value);
					// When the timer is disposed it passes the elapsed time to the tracker; the ?.
					// covers the case where the tracker has been cleared.
					using (new LoggingTimerWithAction($"Harmonized refresh {scope.ToString()}", timing => _refreshMetricTracker?.SetHarmonizedRefreshTime(timing)))
					using (new UsageLoggingTimer($"{GetActiveFetcherName()} Harmonized Refresh Workbook {_excel.ActiveWorkbookName}", _director.Context.AppName, _director.Context.AppVersion, "CoiMetric"))
					{
						// Returning from inside the using blocks still runs the finally below,
						// which sends the usage log and clears the tracker.
						if (_excel.CheckEditModeAndNotify($"Harmonized Refresh {scope.ToString()}"))
						{
							return;
						}

						// The progress message is looked up by scope. A scope missing from
						// _harmonizedRefreshMessages throws KeyNotFoundException, which the catch
						// below logs.
						using (new HarmonizedProgressMeter(CoiDirectorInternal, _harmonizedRefreshMessages[scope]))
						{
							if (!_disableActiveFieldsInHarmonize)
							{
								if (AtlasProductValidity.IsAtlasFeatureActive("ActiveFieldsExcel"))
								{
									PerformAndLogHarmonizedAction(Constants.ActiveFieldRefreshes[scope], () => RefreshActiveFields(scope));
								}
								else
								{
									NotifyStaleActiveFields(scope);
								}
							}

							if (!_disableQuickReportInHarmonize)
							{
								RefreshQuickReport(scope);
							}

							if (!_disableTLUsageInHarmonize)
							{
								LogTemplateLibraryUsage(scope, oId.Value);
							}

							if (!_disableCydaDexInHarmonize)
							{
								PerformAndLogHarmonizedAction(Constants.CydaDexRefreshes[scope], () => RefreshCydaDexs(scope));
							}

							if (!_disableEqualsFdsInHarmonize)
							{
								PerformAndLogHarmonizedAction(Constants.EqualsFdsRefreshes[scope], () => RefreshEqualsFds(scope));
							}

							if (!_disableActiveGraphInHarmonize)
							{
								PerformAndLogHarmonizedAction(Constants.ActiveGraphRefreshes[scope], () => RefreshActiveGraphs(scope));
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Log.Error($"{scope.ToString()} harmonized refresh failed", ex);
			}
			finally
			{
				// The usage log is sent once per harmonized refresh, on success and failure alike.
				// The field is then cleared, so a later standalone refresh creates its own
				// tracker.
				_refreshMetricTracker?.SendRefreshUsageLog();
				_refreshMetricTracker = null;
			}
		}

		private void RefreshActiveFields(Constants.RefreshScope scope)
		{
			using (new LoggingTimer($"Refresh {scope.ToString()} active fields"))
			using (new UsageLoggingTimer($"ActiveFields Refresh Workbook {_excel.ActiveWorkbookName}", _director.Context.AppName, _director.Context.AppVersion, "CoiMetric"))
			{
				// AutoRecalc is switched off for the ActiveFields action and switched back on in
				// the finally only if it was on before. A throwing action therefore cannot leave
				// it off.
				var oldAutoCalc = _autoCalc.Value;
				if (oldAutoCalc)
				{
					_autoCalc.Value = false;
				}

				try
				{
					CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, Constants.ActiveFieldRefreshes[scope], true, null);
				}
				finally
				{
					if (oldAutoCalc)
					{
						_autoCalc.Value = true;
					}
				}
			}
		}

		private void NotifyStaleActiveFields(Constants.RefreshScope scope)
		{
			using (new LoggingTimer("Notify stale active fields"))
			using (new UsageLoggingTimer($"ActiveFields Notify Stale {_excel.ActiveWorkbookName}", _director.Context.AppName, _director.Context.AppVersion, "CoiMetric"))
			{
				CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, "APW.NotifyStaleDataFields", false, null);
			}
		}

		private void RefreshActiveGraphs(Constants.RefreshScope scope)
		{
			using (new LoggingTimer($"Refresh {scope.ToString()} active graphs"))
			using (new UsageLoggingTimer($"ActiveGraphs Refresh Workbook {_excel.ActiveWorkbookName}", _director.Context.AppName, _director.Context.AppVersion, "CoiMetric"))
			{
				CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, Constants.ActiveGraphRefreshes[scope], true, null);
			}
		}

		/// <summary>
		/// Converts the scope to a name that is sent along with the operation id. Any other scope
		/// value sends an empty string.
		/// </summary>
		private void LogTemplateLibraryUsage(Constants.RefreshScope scope, string operationId)
		{
			using (new LoggingTimer($"Checking for TL worksheets on {scope.ToString()}"))
			{
				var refreshTypeString = "";
				switch (scope)
				{
					case Constants.RefreshScope.Workbook:
						refreshTypeString = "Workbook";
						break;
					case Constants.RefreshScope.Worksheet:
						refreshTypeString = "Worksheet";
						break;
					case Constants.RefreshScope.Selection:
						refreshTypeString = "Selection";
						break;
					default:
						refreshTypeString = "";
						break;
				}
				var eventProperties = new Dictionary<string, object> { { "refreshScope", refreshTypeString }, { "operationId", operationId } };
				CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, "TemplateLibrary.RefreshUsage", false, eventProperties);
			}
		}

		private void RefreshQuickReport(Constants.RefreshScope scope)
		{
			using (new LoggingTimer($"Refresh {scope.ToString()} quick report"))
			{
				// Every QuickReport action submitted below carries both suppression properties.
				// The same dictionary instance is reused for all of them.
				var eventProperties = new Dictionary<string, object>
				{
					{ "SUPPRESS_REFRESH_AG", "YES" },
					{ "SUPPRESS_REFRESH_FDS", "YES" }
				};
				switch (scope)
				{
					case Constants.RefreshScope.Workbook:
						var actionID = Constants.QuickReportRefreshes[scope];
						PerformAndLogHarmonizedAction(actionID, () => CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, actionID, true, eventProperties));
						break;
					// Worksheet scope runs one logged action per selected non-cache sheet,
					// activating each sheet first. ExcelStateSaver restores the saved Excel state
					// afterwards, even when an action throws.
					case Constants.RefreshScope.Worksheet:
						var stateSaver = new ExcelStateSaver(_excel);
						try
						{
							foreach (_Worksheet sheet in LeoExcelApp.GetNonCacheWorksheets(_excel.SelectedSheetsInActiveWindow))
							{
								sheet.Activate();
								// actionID is reassigned inside the loop. The lambda runs
								// synchronously within the same iteration, so it always uses the
								// current value.
								actionID = Constants.QuickReportRefreshes[scope];
								PerformAndLogHarmonizedAction(actionID, () => CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, actionID, true, eventProperties));
							}
						}
						finally
						{
							stateSaver.RestoreSavedState(_excel);
						}
						break;
					case Constants.RefreshScope.Selection:
						// Selection scope refreshes only when every cell is selected, and then
						// uses the worksheet action ID. Any smaller selection submits nothing.
						if (_excel.IsSelectedAllCells)
						{
							actionID = Constants.QuickReportRefreshes[Constants.RefreshScope.Worksheet];
							PerformAndLogHarmonizedAction(actionID, () => CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, actionID, true, eventProperties));
						}
						break;
				}
			}
		}

		private void RefreshEqualsFds(Constants.RefreshScope scope)
		{
			using (new UsageLoggingTimer($"{GetActiveFetcherName()} Equals FDS Refresh {_excel.ActiveWorkbookName}", _director.Context.AppName, _director.Context.AppVersion, "CoiMetric"))
			{
				// The IS_HARMONIZED_REFRESH property is read by RefreshFds and passed to
				// RefreshFdsImpl. When no formulas are found, RefreshFdsImpl then cancels the
				// harmonized completion log.
				var dict = new Dictionary<string, object> { { "IS_HARMONIZED_REFRESH", true } };
				CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, Constants.EqualsFdsRefreshes[scope], false, dict);
			}
		}

		private void RefreshCydaDexs(Constants.RefreshScope scope)
		{
			using (new LoggingTimer("CYDADEX Refresh"))
			{
				var dict = new Dictionary<string, object> { { "IS_HARMONIZED_REFRESH", true } };
				CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, Constants.CydaDexRefreshes[scope], false, dict);
			}
		}
		#endregion
		
		#region OnlineApplications
		private void GetResizeSettingsFromServer()
		{
			// Issues a GET request for the user settings section through an in-process executor.
			// The response is deserialized as a flat string-to-string dictionary, and any failure
			// propagates to RefreshFdsImpl.
			var executor = CoCreateInstanceInProc.Create<IExecutor>(typeof(ExecutorClass).GUID);

			IRequest request = executor.CreateRequest("UserSettings", "settings");
			request.HttpMethod = HttpMethod_t.GET;
			request.SetParameter(ParameterType_t.QUERY, "section", "ATLAS_USER_SETTINGS_V1_02_OFFICE");

			var response = executor.Execute(request);
			var settingsLocker = JsonConvert.DeserializeObject<Dictionary<string, string>>(response.DataAsString);
			// Overwrite protection falls back to its current value when the server has no usable
			// entry. _skipResizeOverwrite is reset at every refresh, so a "skip" choice with the
			// checkbox ticked lasts for only one refresh.
			_resizeOverwriteProtection = extractBinaryUserSetting(settingsLocker, "FDSOverwriteProtection_UserPref", _resizeOverwriteProtection);
			_skipResizeOverwrite = false;

			// A per-workbook AutoResize setting takes priority. Only AutoResizeNone consults the
			// server preference, which defaults to true; AutoResizeYes gives true and any other
			// value gives false.
			var autoResizePerWrkBk = _excel.AutoResizePerWrkBk;
			if (autoResizePerWrkBk == Constants.AutoResizeSetting.AutoResizeNone)
			{
				_arrayResize = extractBinaryUserSetting(settingsLocker, "FDSResizeArrays_UserPref", true);
			}
			else
			{
				_arrayResize = autoResizePerWrkBk == Constants.AutoResizeSetting.AutoResizeYes;
			}
		}

		/* Parses user settings from the server and returns a boolean corresponding
		 * to a users preferences for a binary setting. Return values are as follows:
		 * 
		 * - Returns the passed in default value when settingName doesn't exist in settingsLocker.
		 * 
		 * - Logs and returns the passed in default value when the setting value is an empty string.
		 * 
		 * - Returns true if the setting value parses to the integer 1, false for any other integer.
		 * 
		 * - Logs and returns the passed in default value if the value can't be parsed to an int.
		 */
		private static bool extractBinaryUserSetting(IDictionary<string, string> settingsLocker, string settingName, bool defaultValue)
		{
			string settingValue;
			if (!settingsLocker.TryGetValue(settingName, out settingValue))
			{
				return defaultValue;
			}

			if (settingValue == string.Empty)
			{
				Log.Warn(@"Setting value is invalid for a binary setting, key: " + settingName + ", value: " + settingValue);
			}
			else
			{
				int outputValue;
				if (int.TryParse(settingValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out outputValue))
				{
					// Examples: "1" gives true; "0" or "2" gives false; " 1" also gives true,
					// because NumberStyles.Integer allows surrounding whitespace and a sign. "yes"
					// logs a warning and returns the default.
					return (outputValue == 1);
				}
				Log.Warn(@"Unable to parse setting from UserSettings service, key: " + settingName + ", value: " + settingValue);
			}
			return defaultValue;
		}
		#region OnlineApplicationUtilities
		/// <summary>
		/// Builds the standard argument list for online applications: the Excel window handle, the
		/// active workbook's full path when there is one, and two caller flags by default. Example:
		/// handle 1234 with no workbook open gives "EXCEL_HWND=1234", "SHELL_APP=TRUE",
		/// "CALLED_FROM=EXCEL".
		/// </summary>
		private static List<object> StandardExcelArgs(bool addCallerArgs = true)
		{
			var result = new List<object>
			{
				"EXCEL_HWND=" + _excel.Hwnd
			};
			if (_excel.ActiveWorkbook != null)
			{
				result.Add("EXCEL_WORKBOOK=" + _excel.ActiveWorkbook.FullName);
			}
			if(addCallerArgs)
			{
				result.Add("SHELL_APP=TRUE");
				result.Add("CALLED_FROM=EXCEL");
			}
			return result;
		}

		private static object RunOnlineApplication(string appName, string argsCsv)
		{
			// The whole CSV string is passed as a single argument element.
			return RunOnlineApplication(appName, new object[] { argsCsv });
		}

		private static object RunOnlineApplication(string appName, object[] args)
		{
			return ExecuteApplication(appName, () =>
			{
				// args is passed by reference, so the called API can replace the array. Its return
				// value is handed back unchanged.
				return _fendemex.FdsApi.RunApplication(appName, ref args);
			});
		}

		private static bool StartOnlineApplication(string appName, List<object> args)
		{
			return StartOnlineApplication(appName, args.ToArray());
		}

		private static bool StartOnlineApplication(string appName, object[] args)
		{
			// Returns true once the start call completes. Any failure inside ExecuteApplication
			// yields default(bool), which is false.
			return ExecuteApplication(appName, () =>
			{
				FendemexApi.FlashActivate(_fendemex.FdsApi);
				_fendemex.FdsApi.StartApplication(appName, ref args);
				return true;
			});
		}

		/// <summary>
		/// Shared wrapper for online applications. It does nothing in cell edit mode or when going
		/// online fails, returning default(T): null for object and false for bool. DisplayAlerts is
		/// off during the call, and an exception shows an error dialog with its message.
		/// </summary>
		private static T ExecuteApplication<T>(string appName, Func<T> execute)
		{
			if (_excel.CheckEditModeAndNotify(appName))
				return default(T);

			// Starts as true, so when the method returns early because going online fails, the
			// finally still writes true to DisplayAlerts.
			var oldDisplayAlerts = true;
			try
			{
				if (!_fendemex.GetOnline())
					return default(T);

				oldDisplayAlerts = _excel.DisplayAlerts;
				_excel.DisplayAlerts = false;
				return execute();
			}
			catch (Exception e)
			{
				Log.Error($"Unable to start on-line application: {appName}");
				CustomDialog.ShowError(Properties.Resources.OnlineAppErr + "\n" + e.Message);
				return default(T);
			}
			finally
			{
				_excel.DisplayAlerts = oldDisplayAlerts;
			}
		}
		#endregion

		private static void ExcelConnectHelp(ICoiEvent evt)
		{
			OnlineAssistantHelper.LaunchOnlineAssistant("EXCELCONNECT", "PORTAL");
		}

		private static void OnlineLearning(ICoiEvent evt)
		{
			OnlineAssistantHelper.LaunchOnlineAssistant("LEARNING_BELREVO", "LF_SPREADSHEET_REPORTS");
		}

		private static void TemplateTips(ICoiEvent evt)
		{
			OnlineAssistantHelper.LaunchOnlineAssistant("EXCEL", "EXCEL_TEMPLATE_TIPS");
		}

		private static void IdentifierLookup(ICoiEvent evt)
		{
			LaunchIdentifierLookup();
		}

		/// <summary>
		/// Builds the lookup's launch arguments, runs the dialog synchronously through its build,
		/// convert, run and post-run steps, and writes the chosen identifiers into the sheet. Any
		/// exception is logged with its message only.
		/// </summary>
		private static void LaunchIdentifierLookup()
		{
			try
			{
				var IL = new IdentifierLookupDlg(null);

				// The owner window handle is added only when an active Office window is found.
				var args = new Dictionary<string, string>(IdentifierLookup4Args);

				IntPtr owner;
				if (OfficeWindow.GetActiveOfficeWindow(_director, out owner))
				{
					args["OWNER_HWND"] = owner.ToString();
				}

				IL.BuildLaunchArgs("IL4", args, new List<string>(), "WORKSTATION");

				IL.ConvertLaunchArgs();
				IL.Run();
				IL.PostRun();

				IdentifierLookupCompleted(IL.ListResults);
			}
			catch (Exception ex)
			{
				Log.Error("IL4 FAILED: " + ex.Message);
			}
		}

		/// <summary>
		/// Entry 0 of the results is never written; entries from 1 on are identifiers. "_CANCEL" or
		/// "_NOSELECTION" at index 1, an empty list, or a single entry writes nothing. Example:
		/// ["x","AAA","BBB"] writes AAA and BBB into two cells going down from the active cell.
		/// </summary>
		private static void IdentifierLookupCompleted(List<string> results)
		{
			if ((results.Count > 1 && results[1] == "_CANCEL") || results.Count == 0)
				return;


			if (results.Count < 2)
				return;

			if (results[1] == "_NOSELECTION")
				return;
				
			var nbrRows = results.Count - 1;

			var ids = new string[nbrRows, 1];

			for (int i = 0; i < nbrRows; i++)
				ids[i, 0] = results[i+1];

			// The address is resolved through the active cell's Range, so it is relative to that
			// cell. Example: with the active cell at C5 and two identifiers, "A1:A2" means C5:C6.
			var topLeft = string.Format("A1:A{0}", nbrRows);

			var ws = _excel.ActiveCell.Range[topLeft];

			// The [n,1] array writes one value per row in a single assignment.
			ws.Formula = ids;

		}

		private static void EconomicLookup(ICoiEvent evt)
		{
			IntPtr owner;
			OfficeWindow.GetActiveOfficeWindow(_director, out owner);
			SeriesLookupDlg.Run(owner, _excel, _director);
		}

		private static void Edgar(ICoiEvent evt)
		{
			if (!StandaloneUtilities.GetOnline())
			{
				Log.Error("Authentication failed, possibly due to user cancel");
				return;
			}

			// Goes online first, then opens the filings dialog at a fixed size. The owner is set
			// only when an active Office window is found.
			var htmlDialog = new HtmlDialog();
			IntPtr owner = IntPtr.Zero;
			htmlDialog.Service = "filings-wizard";
			htmlDialog.Url = "";
			htmlDialog.InitialWidth = 1050;
			htmlDialog.InitialHeight = 855;

			if (OfficeWindow.GetActiveOfficeWindow(_director, out owner))
			{
				htmlDialog.Owner = owner;
			}
			htmlDialog.ShowWinForm();
		}

		private static void FileTransferGeneric(ICoiEvent evt)
		{
			StartOnlineApplication(FileTransferAppName, StandardExcelArgs());
		}
		#endregion
		#region TemplateManagement

		private static void CheckReplaceVolatileCodes(ICoiEvent evt)
		{
			try
			{
				// When SaveStateAndSuppressInput returns false, the method returns at once, but
				// the finally still calls RestoreState. Other template-management handlers follow
				// the same pattern.
				if (!_excel.SaveStateAndSuppressInput()) return;

				if (_excel.ActiveWbContainsVolatileCode())
				{
					string[] buttons = { "&" + Properties.Resources.Replace, "&" + Properties.Resources.DontReplace, "&" + Properties.Resources.Help };
					uint result = CustomDialog.ShowDialog("BelreVo",
						Properties.Resources.VolatileCodeFoundMsg, buttons);
					// Button index 2 (Help) opens the online help and shows the same dialog again.
					// The loop ends on index 0 (Replace) or 1 (Don't Replace), and only 0 replaces
					// the volatile codes.
					while (result == 2)
					{
						OnlineAssistantHelper.LaunchOnlineAssistant("EXCEL", "VOLATILE_FUNCTIONS");
						result = CustomDialog.ShowDialog("BelreVo", Properties.Resources.VolatileCodeFoundMsg, buttons);
					}

					if (result == 0)
					{
						_excel.ReplaceVolatileCodesInActiveWb();
						var protectedSheetNames = _excel.ProtectedSheetNames;
						// ProtectedSheetNames is empty when no protected sheets were found.
						// Otherwise the names are appended to the warning.
						if (string.Empty != protectedSheetNames)
						{
							CustomDialog.ShowMessage(Properties.Resources.ProtectedWorksheetsWarnMsg + protectedSheetNames);
						}
					}
				}
				else
				{
					var msg = Properties.Resources.VolatileCodeNotFoundMsg;
					var protectedSheetNames = _excel.ProtectedSheetNames;
					if (string.Empty != protectedSheetNames)
					{
						msg = msg + ".\n" + Properties.Resources.ProtectedWorksheetsWarnMsg + protectedSheetNames;
					}
					CustomDialog.ShowMessage(msg);
				}
			}
			catch (Exception e)
			{
				CustomDialog.ShowError(Properties.Resources.VolatileCheckErrMsg);
				Log.Error("Unable to process volatile code checking command", e);
			}
			finally
			{
				_excel.RestoreState();
			}

		}

		private static void PerformWorkbookCleanup(ICoiEvent evt)
		{
			try
			{
				if (_excel.ActiveWorkbook == null)
				{
					string noActiveWorkbookCaption = Properties.Resources.NoWbOpenErrMsg;
					CustomDialog.ShowError(noActiveWorkbookCaption);
					return;
				}

				string prompt = Properties.Resources.WorkbookCleanupMsg;
				string[] buttons = new string[] { Properties.Resources.Continue, Properties.Resources.Cancel };
				// Index 1 is Cancel, which returns before any state is saved or changed.
				uint dlgResult = CustomDialog.ShowDialog("BelreVo", prompt, buttons, IconType.Information);
				if (1 == dlgResult)
				{
					return;
				}

				if (!_excel.SaveStateAndSuppressInput())
				{
					return;
				}

				_excel.Calculation = XlCalculation.xlCalculationManual;

				int num_links = 0;
				// num_links is passed by reference and receives the number of legacy audit links
				// removed. The success message includes it.
				bool auditCleanupSucceeded = _excel.RemoveLegacyAuditing(ref num_links);
				// Two deletion rules are applied in one pass: names that match audit link names,
				// and names that conflict with =FDS formula names. Each rule keeps its own
				// DeletionCount.
				ExcelApplication.NameDeletionInterface auditNames = new ExcelApplication.NameDeletionInterface(Constants.AuditLinkNames,
					_excel.CheckContains);
				ExcelApplication.NameDeletionInterface fdsNamesWithFormulaData = new ExcelApplication.NameDeletionInterface(Constants.AllFdsFormulas,
					_excel.CheckForNameConflictingWithFormula);
				var namesInterface = new List<ExcelApplication.NameDeletionInterface> { auditNames, fdsNamesWithFormulaData };
				_excel.RemoveNamesWithMultipleRules(namesInterface);

				var resolutionResult = true;
				// Reference errors are resolved only when conflicting names were deleted.
				// Otherwise resolutionResult stays true and the message reports zero names
				// deleted.
				if (fdsNamesWithFormulaData.DeletionCount > 0)
				{
					// update the =FDS and individual argument ranges if names were deleted
					resolutionResult = _excel.ResolveRefErrors();
				}
				// Setting StatusBar to false returns Excel's status bar to its default text.
				_excel.StatusBar = false;

				string caption = Properties.Resources.CleanCompleteMsg;
				string totalString = Properties.Resources.AuditCleanupSuccessMsg1;
				string message = Properties.Resources.AuditCleanupErrMsg;
				if (auditCleanupSucceeded)
				{
					message = auditNames.DeletionCount.ToString() + totalString + num_links.ToString() + Properties.Resources.AuditCleanupSuccessMsg2;
				}
				CustomDialog.ShowMessage(caption +
					message
					+ Properties.Resources.ResolveRefErrsMsg
					+ (resolutionResult ? (Properties.Resources.Deleted + fdsNamesWithFormulaData.DeletionCount.ToString()
						+ Properties.Resources.ResolveRefErrsSuccessMsg) : Properties.Resources.ResolveRefErrsErrMsg));
			}
			catch (Exception e)
			{
				Log.Error("Unable to clean up workbook - ", e);
			}
			finally
			{
				_excel.RestoreState();
			}
		}

		private static void HardcodeFdsAll(ICoiEvent evt)
		{
			HardcodeFds(selected: false);
		}

		private static void HardcodeFdsSelected(ICoiEvent evt)
		{
			HardcodeFds(selected: true);
		}

		/// <summary>
		/// The selected sheet names and the active sheet name are captured from the source
		/// workbook. After hardcoding they are reapplied by name to the new copy, which is then
		/// saved.
		/// </summary>
		private static void HardcodeFds(bool selected)
		{
			//Save selected sheet names to restore it after hardcoding.
			var selectedSheetNames = LeoExcelApp.GetSheetNames(_excel.SelectedSheetsInActiveWindow);

			//Save active sheet name to restore it after hardcoding.
			var activeSheetName = LeoExcelApp.GetSheetName(_excel.ActiveSheet);

			_Workbook hardcodeAsNewWb = null;

			if (!_excel.SaveStateAndSuppressInput())
			{
				return;
			}

			try
			{
				hardcodeAsNewWb = HardcodeFdsImpl(selected);
			}
			catch (Exception e)
			{
				Log.Error("A problem occurred hard-coding the values.", e);
				CustomDialog.ShowError(Properties.Resources.HardCodeErrMsg + ":\n" + e.Message);
			}
			finally
			{
				// RestoreState runs first. The new copy is activated, given the saved sheet
				// selection and saved only when HardcodeFdsImpl returned it.
				_excel.RestoreState();

				//Only change the new workbook if it was created. Do nothing if HardCode was canceled before opening new workbook.
				if (hardcodeAsNewWb != null)
				{
					hardcodeAsNewWb.Activate();
					_excel.SelectSheetsByName(selectedSheetNames);
					_excel.ActivateSheetByName(activeSheetName);
					hardcodeAsNewWb.Save();
				}
			}
		}

		private static _Workbook HardcodeFdsImpl(bool selected)
		{
			// Hardcoding requires a cache in the active workbook, because formulas are replaced
			// with their stored values.
			if (!_excel.ActiveWbkHasCache())
			{
				CustomDialog.ShowMessage(Properties.Resources.HardCodeCacheMissingWarning);
				return null;
			}

			// The user chooses where the copy is saved. A null path means the save dialog was
			// cancelled, and the method returns without changing anything.
			string newFilePath = _excel.SaveActiveWorkbookCopy(Properties.Resources.HardCodeSaveAsDialogTitle);

			if (newFilePath == null)
			{
				return null;
			}

			// Open the new saved workbook.
			var hardcodeAsNewWb = _excel.OpenWorkbook(newFilePath);

			if (hardcodeAsNewWb == null)
			{
				CustomDialog.ShowError(Properties.Resources.HardCodeErrMsg);
				return null;
			}

			hardcodeAsNewWb.Activate();

			// If the copy opened read-only, it is switched to read-write. The reference is then
			// taken again from ActiveWorkbook, and the read-only recommendation is cleared.
			if (hardcodeAsNewWb.ReadOnly)
			{
				hardcodeAsNewWb.ChangeFileAccess(XlFileAccess.xlReadWrite);
				hardcodeAsNewWb = _excel.ActiveWorkbook;
				hardcodeAsNewWb.ReadOnlyRecommended = false;
			}

			// UserSelectionExists records whether only the selection is searched. Every =FDS
			// formula found, in the whole workbook or in the active range, is then replaced with
			// its value.
			_excel.UserSelectionExists = selected;
			if (!selected)
			{
				_excel.FindFDSFormulas(null, Constants.FindAllFds, false);
			}
			else
			{
				_excel.FindFDSFormulasInActiveRange(null, Constants.FindAllFds);
			}

			_excel.StatusBar = Properties.Resources.HardCodeStatusMsg;
			_excel.ReplaceFDSFormulasWithValues();
			return hardcodeAsNewWb;
		}

		private void DeactivateFDSCodesInActiveWorkbook(ICoiEvent evt)
		{
			// The tooltip setting is read from the registry each time, just before deactivation.
			_excel.AddDeactivationToolTips = _deactivationTooltips;

			// Up to two confirmations are shown: an uncalculated-formula warning only when one
			// applies, then the general warning. Index 1 (Cancel) in either returns before any
			// state is saved.
			if (_excel.ActiveWbContainsUncalculatedFdsFormula())
			{
				string[] uncalcButtons = { Properties.Resources.Proceed, Properties.Resources.Cancel };
				if (CustomDialog.ShowDialog("BelreVo", Properties.Resources.UncalcWarning, uncalcButtons)
					== 1)
				{
					return;
				}
			}

			string[] buttons = { Properties.Resources.Continue, Properties.Resources.Cancel };
			if (CustomDialog.ShowDialog("BelreVo", Properties.Resources.TemplateManagementWarnMsg, buttons)
				== 1)
			{
				return;
			}

			try
			{
				if (!_excel.SaveStateAndSuppressInput()) return;
				_excel.ScreenUpdating = false;

				// Hidden sheets are unhidden for the duration of this block, and their hidden
				// states are restored on dispose. Formulas are saved into data validation before
				// being replaced with values, and ReactivateFDSCodesInActiveWorkbook later
				// restores them from there.
				using (var useHiddenSheetUnhider = new ExcelApplication.UnhideWorksheetsAndStoreHiddenStates(_excel.ActiveWorkbook))
				{
					_excel.SaveFDSFormulasToValidation();
					_excel.ReplaceFDSFormulasWithValues();
				}

				var protectedSheetNames = _excel.ProtectedSheetNames;
				if (string.Empty != protectedSheetNames)
				{
					CustomDialog.ShowMessage(Properties.Resources.ProtectedWorksheetsWarnMsg + protectedSheetNames);
				}
			}
			catch (Exception e)
			{
				Log.Error("Unable to deactivate =FDS codes in the active workbook", e);
				CustomDialog.ShowError(Properties.Resources.DeactivationErrMsg + ":\n" + e.Message);
			}
			finally
			{
				_excel.RestoreState();
			}
		}

		private static void ReactivateFDSCodesInActiveWorkbook(ICoiEvent evt)
		{
			try
			{
				if (!_excel.SaveStateAndSuppressInput()) return;

				_excel.RestoreFDSFormulasFromValidation();

				// No completion message is shown after the user cancels.
				if (_excel.CancelRequested == false)
				{
					var message = Properties.Resources.ReactivateFDSCompletedMsg;
					var protectedSheetNames = _excel.ProtectedSheetNames;
					if (string.Empty != protectedSheetNames)
					{
						message = message + ".\n" + Properties.Resources.ProtectedWorksheetsWarnMsg + protectedSheetNames;
					}

					CustomDialog.ShowMessage(message);
				}
			}
			catch (Exception e)
			{
				Log.Error("Unable to reactivate =FDS codes in the active workbook", e);
				CustomDialog.ShowError(Properties.Resources.ReactivationErrMsg + ":\n" + e.Message);
			}
			finally
			{
				_excel.RestoreState();
			}
		}

		private static void FormatCellsAsIDs(ICoiEvent evt)
		{
			try
			{
				// FormatCellsAsIDs and UnformatCellsAsIDs search the same constants in the
				// selected range. The flag decides whether the identifier format is applied (true)
				// or removed (false).
				var dataCells = _excel.FindNumericAndTextualConstants(_excel.SelectedRange);
				_excel.ApplyDataFormat(dataCells, true);
			}
			catch (Exception e)
			{
				Log.Error("Unable to format cells as identifiers", e);
			}
		}

		private static void UnformatCellsAsIDs(ICoiEvent evt)
		{
			try
			{
				var dataCells = _excel.FindNumericAndTextualConstants(_excel.SelectedRange);
				_excel.ApplyDataFormat(dataCells, false);
			}
			catch (Exception e)
			{
				Log.Error("Unable to format cells as identifiers", e);
			}
		}

		private void ConvertAllCSEToDynamicArrays(ICoiEvent evt)
		{
			ConvertArrays(LeoExcelApp.ArrayConversionType.DynamicArray, Constants.RefreshScope.Workbook);
		}

		private void ConvertCSEToDynamicArraysInWorksheets(ICoiEvent evt)
		{
			ConvertArrays(LeoExcelApp.ArrayConversionType.DynamicArray, Constants.RefreshScope.Worksheet);
		}

		private void ConvertCSEToDynamicArraysInSelection(ICoiEvent evt)
		{
			ConvertArrays(LeoExcelApp.ArrayConversionType.DynamicArray, Constants.RefreshScope.Selection);
		}

		private void ConvertAllDynamicToCSEArrays(ICoiEvent evt)
		{
			ConvertArrays(LeoExcelApp.ArrayConversionType.CSEArray, Constants.RefreshScope.Workbook);
		}

		private void ConvertDynamicToCSEArraysInWorksheets(ICoiEvent evt)
		{
			ConvertArrays(LeoExcelApp.ArrayConversionType.CSEArray, Constants.RefreshScope.Worksheet);
		}

		private void ConvertDynamicToCSEArraysInSelection(ICoiEvent evt)
		{
			ConvertArrays(LeoExcelApp.ArrayConversionType.CSEArray, Constants.RefreshScope.Selection);
		}

		private static void ConvertArrays(LeoExcelApp.ArrayConversionType arrayType, Constants.RefreshScope scope)
		{
			try
			{
				// Conversion needs dynamic-array aware Excel. Only conversion to dynamic arrays
				// adds the spill warning to the confirmation text.
				if (!_excel.IsDynamicArrayAware)
				{
					CustomDialog.ShowError(Properties.Resources.DynamicArrayIncompatibilityErrMsg);
					return;
				}
				var isCSEArrayConversion = arrayType == LeoExcelApp.ArrayConversionType.CSEArray;
				string[] buttons = { Properties.Resources.Continue, Properties.Resources.Cancel };
				var warningMessage = Properties.Resources.TemplateManagementWarnMsg +
				                     (isCSEArrayConversion ? string.Empty : " " + Properties.Resources.SpillWarnMsg);
				if (CustomDialog.ShowDialog("BelreVo", warningMessage, buttons) == 1)
				{
					return;
				}

				if (!_excel.SaveStateAndSuppressInput()) return;

				_excel.StatusBar = isCSEArrayConversion ? Properties.Resources.ConversionToCSEArrayStatusMsg : Properties.Resources.ConversionToDynamicArrayStatusMsg;
				switch (scope)
				{
					case Constants.RefreshScope.Workbook:
						FindAndConvertArrays(arrayType, selected: false);
						break;
					case Constants.RefreshScope.Worksheet:
						// Each selected non-cache sheet is activated and its used range selected,
						// so the selection-based search covers the whole sheet.
						var sheets = LeoExcelApp.GetNonCacheWorksheets(_excel.UserSelectedSheets);
						foreach (_Worksheet sheet in sheets)
						{
							sheet.Activate();
							sheet.UsedRange.Select();
							FindAndConvertArrays(arrayType, selected: true);
						}
						break;
					case Constants.RefreshScope.Selection:
						FindAndConvertArrays(arrayType, selected: true);
						break;
				}

				if (_excel.CancelRequested == false)
				{
					_excel.StatusBar = Properties.Resources.ProcessCompletedMsg;
					CustomDialog.ShowMessage(Properties.Resources.ArrayConversionCompletedMsg);
				}
			}
			catch (Exception ex)
			{
				Log.Error(Properties.Resources.ArrayConversionErrMsg, ex);
				CustomDialog.ShowError(Properties.Resources.ArrayConversionErrMsg + "\n" + ex.Message);
			}
			finally
			{
				_excel.RestoreState();
			}
		}

		/// <summary>
		/// During the search, conversions are only queued. They run after the search finishes, and
		/// not at all if the user cancelled, in which case CanceledException reaches ConvertArrays'
		/// catch.
		/// </summary>
		private static void FindAndConvertArrays(LeoExcelApp.ArrayConversionType arrayType, bool selected)
		{
			var delayedAction = new DelayedAction();
			ExcelApplication.RangeFoundAction arrayConversionAction =
				rng => QueueArrayConversionAction(delayedAction, (arrayType == LeoExcelApp.ArrayConversionType.CSEArray), rng);

			if (!selected)
			{
				_excel.FindFDSFormulas(arrayConversionAction, Constants.FindAllEqualsFds, false);
			}
			else
			{
				_excel.FindFDSFormulasInActiveRange(arrayConversionAction, Constants.FindAllEqualsFds);
			}

			if (_excel.CancelRequested)
				throw new CanceledException("Conversion canceled by user");

			delayedAction.ExecuteActions();
		}

		/// <summary>
		/// Returns false only for a null range and true in every other case, including when queuing
		/// fails and the error is logged.
		/// </summary>
		private static bool QueueArrayConversionAction(DelayedAction delayedAction, bool isCSEArrayConversion, Range range)
		{
			try
			{
				if (range == null)
				{
					return false;
				}

				if (!_excel.IsDynamicArrayAware)
				{
					return true;
				}

				delayedAction.QueueAction(isCSEArrayConversion
					? new System.Action(() => _excel.ConvertDynamicToCSEArray(range))
					: () => _excel.ConvertCSEToDynamicArray(range));
			}
			catch (Exception ex)
			{
				Log.Error($"Unable to queue {(isCSEArrayConversion ? "CSE" : "dynamic")} array conversion action", ex);
			}
			return true;
		}
		#endregion

		#region Handler State

		/// <summary>
		/// Static state shared by all instances and used by the static handlers. The
		/// CoiDirectorInternal setter assigns the first four; _progMeter is set only while
		/// RefreshFdsImpl runs.
		/// </summary>
		private static LeoExcelApp _excel;
		private static FendemexHolder _fendemex;
		private static CacheManager _cache;
		private static ICoiDirectorInternal _director;
		private static LeoProgressMeter _progMeter;
		/// <summary>
		/// Dispatch tables and fixed lists, built once in the constructor.
		/// </summary>
		private readonly Dictionary<string, Action<ICoiEvent>> _actionMap;
		private readonly Dictionary<string, Func<ICoiEvent, object>> _macroMap;
		private readonly Dictionary<Constants.RefreshScope, string> _harmonizedRefreshMessages;
		private readonly List<string> _unsupportedStandaloneOfficeMacros;
		/// <summary>
		/// Non-null during a refresh. It is owned by whichever of HarmonizedRefreshImpl or
		/// RefreshFds created it, and that method sends its usage log and clears it.
		/// </summary>
		private RefreshResult _refreshMetricTracker;
		/// <summary>
		/// Set from the server or workbook setting at each refresh. ResizeArrays sets it to false
		/// while it rewrites formulas, so DetermineResizeNeed records nothing during that time, and
		/// sets it back to true after each round.
		/// </summary>
		private bool _arrayResize;
		private bool _resizeOverwriteProtection;
		private bool _skipResizeOverwrite;
		private static DefaultCellRefPickerForm _refPicker;
		/// <summary>
		/// Counts results still pending in the current pass for progress messages. It is reset
		/// after each pass's requests are made.
		/// </summary>
		private int _fdsCodesCurrentlyRefreshing;
		/// <summary>
		/// Standard outside refreshes. RefreshFdsImpl switches to Queue and then Refresh, and its
		/// finally sets Standard again.
		/// </summary>
		private Constants.UdfMode _mode;
		private static bool _haveShownNowDerivedWarning;
		/// <summary>
		/// Passed by reference to ParseWithTimeSnapshot in Refresh mode, which can set it. It is
		/// cleared at the start and end of each refresh.
		/// </summary>
		private static double? _timeSnapshot;
		/// <summary>
		/// Starts at 1 for the first pass of a refresh; ResolveDependents adds one for each further
		/// pass.
		/// </summary>
		private int _dependencyLevel;
		/// <summary>
		/// True from the moment an upgrade prompt is scheduled until the prompt's callback
		/// finishes, which blocks further prompts in the meantime.
		/// </summary>
		private static bool _willPromptToUpgradeFdsliveFormulas;
		private const string DocPropToPreventPrompt = "DontPromptForFdsliveUpgrade";

		private LazyRegistryBool _autoCalc = new LazyRegistryBool("Excel Link", "AutoRecalc", false);
		private readonly LazyRegistryBool _cacheOnQueue = new LazyRegistryBool("Excel Link", "CacheOnQueue", true);
		private readonly List<ArrayResizeData> _resizableArrays = new List<ArrayResizeData>();
		/// <summary>
		/// The first query key seen for each cell address during a refresh. It is cleared at the
		/// start and end of RefreshFdsImpl.
		/// </summary>
		private readonly Dictionary<string, RefreshRequest> _refreshesByAddress = new Dictionary<string, RefreshRequest>();

		/// <summary>
		/// Read once when the class is first used.
		/// </summary>
		private static bool _logEachFdslive = RegistryHelper.GetRegistryBoolSetting("Excel Link", "LogEachFdslive", false);
		/// <summary>
		/// When true, ProcessUdf returns #CALC at once for every function. It is toggled by the
		/// SET_AUTOCOLORCACHING macro.
		/// </summary>
		private static bool _autoColorDisableUdf = false;
		/// <summary>
		/// Full names of workbooks already prompted for the FDSLIVE upgrade in this process.
		/// Entries are added and never removed.
		/// </summary>
		private static HashSet<string> _promptedForWkb = new HashSet<string>();

		public CoiHandler()
		{
			// Several IDs share handlers, for example "LEO.RefreshAllFDSReports" with
			// "LEO.RefreshAllCydaDexs", and "ExcelLink.RecalcAll" with "LEO.RecalcAll". An unknown
			// action ID throws KeyNotFoundException, which ProcessCommand logs.
			_actionMap = new Dictionary<string, Action<ICoiEvent>>
			{
				{ "LEO.UDF", ProcessUdf },
				{ "LEO.Macro", ProcessMacro },
				{ "LEO.DeactivateFDSCodes", DeactivateFDSCodesInActiveWorkbook },
				{ "LEO.ReactivateFDSCodes", ReactivateFDSCodesInActiveWorkbook },
				{ "LEO.WorkbookCleanUp", PerformWorkbookCleanup },
				{ "LEO.VolatileCodeCheck", CheckReplaceVolatileCodes },
				{ "LEO.CancelRecalc", CancelRefresh },
				{ "LEO.RecalcAll", RefreshFdsAll },
				{ "LEO.RecalcSelected", RefreshFdsSelected },
				{ "LEO.RecalcWorksheet", RefreshFdsWorksheet },
				{ "LEO.RefreshAllCydaDexs", RefreshAllCydaDexs },
				{ "LEO.RefreshAllFDSReports", RefreshAllCydaDexs },
				{ "LEO.RefreshCydaDexsInWorksheet", RefreshCydaDexsInWorksheet },
				{ "LEO.RefreshCydaDexsInSelection", RefreshCydaDexsInSelection },
				{ "LEO.FileTransferUpload", FileTransferUpload },
				{ "LEO.FileTransferDownload", FileTransferDownload },
				{ "LEO.DataCentralUpload", DataCentralUpload },
				{ "LEO.CydaDexBuilder", LaunchCydaDexBuilder },
				{ "LEO.UpgradeLegacyFdslive", UpgradeLegacyFdslive },
				{ "LEO.HandleSignalLegacyFdsliveFormula", HandleSignalLegacyFdsliveFormula },
				{ "HarmonizedRefresh.Workbook", HarmonizedRefreshWorkbook },
				{ "HarmonizedRefresh.Worksheet", HarmonizedRefreshWorksheets },
				{ "HarmonizedRefresh.Selection", HarmonizedRefreshSelection },
				{ "APWAgRefresh.Workbook", ApwAgRefreshWorkbook },
				{ "APWAfRefresh.Workbook", ApwAfRefreshWorkbook },
				{ "ExcelLink.RecalcAll", RefreshFdsAll },
				{ "ExcelLink.RecalcSelected", RefreshFdsSelected },
				{ "ExcelLink.HardcodeAll", HardcodeFdsAll },
				{ "ExcelLink.HardcodeSelected", HardcodeFdsSelected },
				{ "ExcelLink.IdentifierLookup", IdentifierLookup },
				{ "ExcelLink.EconomicLookup", EconomicLookup },
				{ "ExcelLink.Edgar", Edgar },
				{ "ExcelLink.FileTransferGeneric", FileTransferGeneric },
				{ "ExcelLink.OnlineLearning", OnlineLearning },
				{ "ExcelLink.ExcelLinkTip", TemplateTips },
				{ "ExcelLink.ExcelConnectHelp", ExcelConnectHelp },
				{ "ExcelLink.DownloadFile", DataDownloading },
				{ "ExcelLink.FormatCellAsIDs", FormatCellsAsIDs },
				{ "ExcelLink.UnFormatCellsAsIDs", UnformatCellsAsIDs },
				{ "ExcelLink.FileTransferPersonal", FileTransferPersonal },
				{ "ExcelLink.UploadCurrentSheet", UploadCurrentWorkbook },
				{ "LEO.ConvertCSEArraysInWorkbook", ConvertAllCSEToDynamicArrays },
				{ "LEO.ConvertCSEArraysInWorksheets", ConvertCSEToDynamicArraysInWorksheets },
				{ "LEO.ConvertCSEArraysInSelection", ConvertCSEToDynamicArraysInSelection },
				{ "LEO.ConvertDynamicArraysInWorkbook", ConvertAllDynamicToCSEArrays },
				{ "LEO.ConvertDynamicArraysInWorksheets", ConvertDynamicToCSEArraysInWorksheets },
				{ "LEO.ConvertDynamicArraysInSelection", ConvertDynamicToCSEArraysInSelection },
				{ "LEO.CheckCydaDexBody", IsPartofCydaDex },
				{ "LEO.CydaDexGetAuditData", GetCydaDexAuditData }
			};

			// Macro names mapped to handlers. Each handler's return value becomes the event's
			// RESULT in ProcessMacro.
			_macroMap = new Dictionary<string, Func<ICoiEvent, object>>
			{
				{ "SET_AUTOCALC", SetAutoCalc },
				{ "GET_AUTOCALC", GetAutoCalc },
				{ "CLEARCACHE", ClearCache },
				{ "SAVECACHE", SaveCache },
				{ "REMOVECACHE", RemoveCache },
				{ "REMOVE_MEM_CACHE", RemoveMemCache },
				{ "PREFETCH", PrefetchData },
				{ "GET_CELL_REF", GetCellRef },
				{ "PICK_CELL_REF", PickCellRef },
				{ "GET_DEACTIVATION_INFO", GetDeactivationInfo },
				{ "START_APP", StartApp },
				{ "RUN_APP", RunApp },
				{ "RUN_AUTOKEY", RunAutokey },
				{ "IS_ONLINE", IsOnline },
				{ "GET_ONLINE", GetOnline },
				{ "LOGOFF", Logoff },
				{ "ACTIVATE_FENDEMEX", ActivateFendemex },
				{ "QUIT_FENDEMEX", QuitFendemex },
				{ "SET_PROGRESSMETER", SetProgressMeter },
				{ "SET_AUTORESIZESETTING", SetAutoResizeSetting },
				{ "GET_AUTORESIZESETTING", GetAutoResizeSetting },
				{ "SET_NOWHANDLING", SetNowHandling },
				{ "GET_SEARCH_ORDER", GetSearchOrder },
				{ "SET_SEARCH_ORDER", SetSearchOrder },
				{ "SET_FILTERSAVERWORKBOOKSETTING", SetFilterSaverWorkbookSetting },
				{ "GET_FILTERSAVERWORKBOOKSETTING", GetFilterSaverWorkbookSetting },
				{ "SET_AUTOCOLORCACHING", SetAutoColorCaching }
			};

			// Macros that ProcessMacro refuses for standalone Office users, showing a message and
			// returning false instead.
			_unsupportedStandaloneOfficeMacros = new List<string>
			{
				"START_APP", "RUN_APP", "RUN_AUTOKEY", "IS_ONLINE", "GET_ONLINE", "LOGOFF", "ACTIVATE_FENDEMEX", "QUIT_FENDEMEX"
			};

			_harmonizedRefreshMessages = new Dictionary<Constants.RefreshScope, string>
			{
				{ Constants.RefreshScope.Workbook, Properties.Resources.RefreshWorkbookMsg },
				{ Constants.RefreshScope.Worksheet, Properties.Resources.RefreshWorksheetMsg },
				{ Constants.RefreshScope.Selection, Properties.Resources.RefreshSelectionMsg }
			};
		}

		private bool _autoSave
		{
			get { return RegistryHelper.GetRegistryBoolSetting("Excel Link", @"AutoSave", true); }
			set { RegistryHelper.SetRegistryBoolSetting("Excel Link", @"AutoSave", value); }
		}

		private bool _volatileCodeCheck
		{
			get { return RegistryHelper.GetRegistryBoolSetting("Excel Link", @"VolatileCodeCheck", true); }
			set { RegistryHelper.SetRegistryBoolSetting("Excel Link", @"VolatileCodeCheck", value); }
		}

		private bool _filterSaverGlobal
		{
			get { return RegistryHelper.GetRegistryBoolSetting("Excel Link", @"=fdsFilterSaver", false); }
			set { RegistryHelper.SetRegistryBoolSetting("Excel Link", @"=fdsFilterSaver", value); }
		}

		private bool _disableImplicitIntersectionOperatorRemoval
		{
			get { return RegistryHelper.GetRegistryBoolSetting("Excel Link", @"DisableImplicitIntersectionOperatorRemoval", false); }
			set { RegistryHelper.SetRegistryBoolSetting("Excel Link", @"DisableImplicitIntersectionOperatorRemoval", value); }
		}

		private static bool ShowProgressMeter
		{
			get { return ProgressMeterWrapperImpl.ShowProgressMeter; }
			set { ProgressMeterWrapperImpl.ShowProgressMeter = value; }
		}

		private void ProcessAutocompleteSettingUpdate(bool isChecked)
		{
			CoreOfficeIntegration.SubmitAction(_director, isChecked ? "EnableBralaFen" : "DisableBralaFen", false, null);
		}

		/// <summary>
		/// The setter builds the Excel wrapper from the director's application object, together
		/// with a new holder and cache manager. Because these fields are static, setting it on any
		/// instance replaces the state used by all of them. On failure an error dialog is shown and
		/// the remaining static fields keep their earlier values.
		/// </summary>
		public ICoiDirectorInternal CoiDirectorInternal
		{
			get { return _director; }
			set
			{
				try
				{
					_director = value;
					_excel = new LeoExcelApp(_director.Context.Application as Microsoft.Office.Interop.Excel.Application);
					_fendemex = new FendemexHolder();
					_cache = new CacheManager(_excel);
					_refreshMetricTracker = null;
				}
				catch (Exception ex)
				{
					CustomDialog.ShowError(Properties.Resources.AppErrMsg);
					Log.Error("Unable to set COI director back-pointer and initialize the application environment", ex);
				}
			}
		}

		public string GetActiveFetcherName()
		{
			// Converts the active workbook's fetcher type to a label for usage logs. Types not
			// listed give "Unknown Fetcher Type".
			var fetcher = _cache.GetActiveWorkbookFetcher();
			if (fetcher is PipeFqlFetcher)
			{
				return "Fonix";
			}
			if (fetcher is FendemexFqlFetcher)
			{
				return "VMS";
			}
			if (fetcher is ShadowFql)
			{
				return "ShadowMode";
			}
			if (fetcher is StreamingPipeFqlFetcher)
			{
				return "StreamingFonix";
			}
			return "Unknown Fetcher Type";
		}

		public void ProcessCommand(ICoiEvent coiEvent)
		{
			try
			{
				// Looks up the handler by action ID and calls it. A missing ID, or any exception
				// from the handler, is logged and not rethrown.
				_actionMap[coiEvent.ActionID](coiEvent);
			}
			catch (Exception ex)
			{
				Log.Error("Unable to process command: " + coiEvent.ActionID, ex);
			}
		}

		public static IFdsFql CreateFetcher()
		{
			// The callback reads _progMeter each time it is called, so it reports cancellation
			// only while RefreshFdsImpl has a progress meter set. At other times it logs an error
			// and returns false.
			Func<bool> isCanceled = () =>
			{
				if (_progMeter != null)
				{
					return _progMeter.IsCanceled();
				}
				Log.Error("Progressmeter is not initialized, error in cancellation");
				return false;
			};

			switch (GetFetcherType())
			{
				case FetcherType.Fonix:
					Log.Info("Constructing Fonix FQL fetcher");
					return new PipeFqlFetcher(isCanceled);
				case FetcherType.Shadow:
					Log.Info("Constructing Shadow Mode FQL fetcher");
					return new ShadowFql(_fendemex, isCanceled, () => _excel.ActiveWorkbookName, true);
				case FetcherType.Streaming:
					Log.Info("Constructing Streaming Fonix Fql fetcher");
					return new StreamingPipeFqlFetcher(isCanceled);
				case FetcherType.Vms:
				default:
					Log.Info("Constructing VMS FQL fetcher");
					return new FendemexFqlFetcher(_fendemex);
			}
		}

		private static FetcherType GetFetcherType()
		{
			// A registry override maps 0 to Vms, 3 to Streaming and any other value to Fonix.
			// Without the override, an active feature flag gives Streaming, and otherwise Fonix is
			// used.
			if (RegistryHelper.RegistrySettingExists("OfficeIntegration", "FdsFetcherType"))
			{
				Log.Info("Using registry override value for FQL fetcher type");
				switch (RegistryHelper.GetRegistryIntSetting("OfficeIntegration", "FdsFetcherType"))
				{
					case 0:
						return FetcherType.Vms;
					case 3:
						return FetcherType.Streaming;
					default:
						return FetcherType.Fonix;
				}
			}

			if (AtlasProductValidity.IsAtlasFeatureActive("StreamingFonixRelease"))
			{
				return FetcherType.Streaming;
			}

			return FetcherType.Fonix;
		}

		private RefreshResult GetRefreshMetricTracker(string actionId, Constants.RefreshScope scope, bool isHarmonizedRefresh, string operationId)
		{
			// These defaults are kept if reading any metric fails. The worksheet count is the
			// number of non-cache sheets for workbook scope and 1 for the other scopes.
			int worksheetCount = 0;
			string calculationMode = string.Empty;
			string workbookId = string.Empty;
			string searchOrder = string.Empty;
			try
			{
				worksheetCount = scope == Constants.RefreshScope.Workbook
					? LeoExcelApp.GetNonCacheWorksheets(_excel.ActiveWorkbook.Worksheets).Count()
					: 1;
				calculationMode = _excel.Calculation.ToString();
				workbookId = _excel.GetWorkbookId(null);
				searchOrder = _excel.WorkbookSearchOrder.ToString();
			}
			catch (Exception ex)
			{
				Log.Debug("Could not get workbook metrics", ex);
			}

			return new RefreshResult(actionId, workbookId, scope.ToString(), calculationMode, searchOrder, worksheetCount, isHarmonizedRefresh, operationId);
		}
		#endregion

		#region Macros

		private void ProcessMacro(ICoiEvent coiEvent)
		{
			// Initialized so the catch has a name to log even when reading NAME fails.
			string name = "N/A";
			try
			{
				name = (string)coiEvent.GetProperty("NAME");
				if (StandaloneUtilities.IsStandaloneOfficeUser() && _unsupportedStandaloneOfficeMacros.Contains(name))
				{
					Log.Debug("Tried to call unsupported macro in Standalone Office mode: " + name);
					CustomDialog.ShowMessage("The macro " + name + " is not available with your current subscription.\nPlease contact BelreVo Support (support@vendor.example) for additional information.");
					coiEvent.SetProperty(CoiEventResultPropertyName, false);
					return;
				}

				// An unknown macro name throws KeyNotFoundException, which the catch turns into
				// RESULT false. Otherwise the handler's return value becomes RESULT.
				coiEvent.SetProperty(CoiEventResultPropertyName, _macroMap[name](coiEvent));
			}
			catch (Exception ex)
			{
				Log.Error("Unable to process macro: " + name, ex);
				coiEvent.SetProperty(CoiEventResultPropertyName, false);
			}
		}

		private static void OnRefPickerClosed(object obj, EventArgs args)
		{
			WinApi.BringWindowToFront("Formula Lookup");
			WinApi.BringWindowToFront("Filings Wizard");
		}

		private object SetAutoCalc(ICoiEvent evt)
		{
			var previous = _autoCalc;
			_autoCalc.Value = (bool)evt.GetProperty("PARAMETERS");
			return previous.Value;
		}

		private object GetAutoCalc(ICoiEvent evt)
		{
			return _autoCalc.Value;
		}

		/// <summary>
		/// Only one picker is open at a time: the macro returns false while _refPicker is set.
		/// GetCellRef releases the picker only after it returns a non-empty selection.
		/// </summary>
		private static object PickCellRef(ICoiEvent evt)
		{
			if (_refPicker != null)
			{
				return false;
			}

			_refPicker = new DefaultCellRefPickerForm(_excel, (bool)evt.GetProperty("PARAMETERS"), null, "Invalid selection.");
			_refPicker.Closed += OnRefPickerClosed;
			_refPicker.Show();
			return true;
		}

		/// <summary>
		/// Polling protocol: "N/A" with no picker or an empty selection, string.Empty while nothing
		/// has been chosen yet (null), and the selection itself once, after which the picker is
		/// released. Example: a poll before picking gives "", after picking B2 gives the address,
		/// and the next poll gives "N/A".
		/// </summary>
		private static object GetCellRef(ICoiEvent evt)
		{
			if (_refPicker == null)
			{
				return "N/A";
			}

			if (_refPicker.SelectionResult == null)
			{
				return string.Empty;
			}

			if (_refPicker.SelectionResult == string.Empty)
			{
				return "N/A";
			}

			string selection = _refPicker.SelectionResult;
			_refPicker = null;
			return selection;
		}

		private static object ClearCache(ICoiEvent evt)
		{
			return _cache.ClearActiveCache();
		}

		private static object RemoveCache(ICoiEvent evt)
		{
			return _cache.DeleteActiveCache();
		}

		private static object RemoveMemCache(ICoiEvent evt)
		{
			return _cache.FlushActiveCache();
		}

		private static object SaveCache(ICoiEvent evt)
		{
			// With the XML cache enabled, the cache sheet is deleted before the cache is written.
			if (LeoExcelApp.IsXmlCacheEnabled)
			{
				_excel.DeleteCacheSheet(_excel.ActiveWorkbook);
				LeoExcelApp.LogXmlCacheDiagnostics("Deleted the cache sheet as part of the XML Cache migration");
			}
			return _cache.WriteActiveCache();
		}

		private static object PrefetchData(ICoiEvent coiEvent)
		{
			// Builds the query from SYMBOL and REQUEST and loads the active cache. USECACHE is
			// unboxed with a direct cast, so the property must hold a bool.
			var fdsQuery = new FdsFormula(coiEvent.GetProperty("SYMBOL") as string, coiEvent.GetProperty("REQUEST") as string, null);
			bool useCache = (bool)coiEvent.GetProperty("USECACHE");
			_cache.LoadActiveCache();
			object result = null;

			// With NOW handling on: in manual calculation, a request accepted by ParseForDayValue
			// with 3650 is stored as #VALUE; otherwise a time-derived request is stored as #VALUE
			// under its truncated form. In both cases the result is #VALUE and no fetch happens.
			if (ExcelNowHandler.NowHandlingEnabled.Value)
			{
				if (_excel.Calculation == XlCalculation.xlCalculationManual && ExcelNowHandler.ParseForDayValue(fdsQuery.Request, 3650))
				{
					_cache.ActiveCache.AddResult(fdsQuery, Constants.ErrValue);
					result = Constants.ErrValue;
				}
				else
				{
					string truncRequest;
					if (ExcelNowHandler.ParseForTimeValue(fdsQuery.Request, out truncRequest))
					{
						_cache.ActiveCache.AddResult(new FdsFormula(fdsQuery.Symbol, truncRequest, null), Constants.ErrValue);
						result = Constants.ErrValue;
					}
				}
			}

			// When no #VALUE was set above, the cache is checked first if USECACHE is true, and
			// GetResult is used when nothing was found there.
			if (result != Constants.ErrValue)
			{
				bool found = false;
				if (useCache)
				{
					found = _cache.ActiveCache.TryGetResult(fdsQuery, WorkbookCache.GetMode.CacheOnly, out result);
				}
				if (!found)
				{
					result = _cache.ActiveCache.GetResult(fdsQuery);
				}
			}

			// #NUM returns false without setting any properties. Otherwise ROWS and COLS describe
			// the shape: a 2D array gives its two lengths, a 1D array gives its length by 1, and a
			// scalar or null gives 1 by 1.
			if (result == Constants.ErrNum)
			{
				return false;
			}

			int rows = 1;
			int cols = 1;
			if (result != null)
			{
				if (result is object[,])
				{
					var table = result as object[,];
					rows = table.GetLength(0);
					cols = table.GetLength(1);
				}
				else if (result is object[])
				{
					rows = (result as object[]).Length;
					cols = 1;
				}
			}

			coiEvent.SetProperty("ROWS", rows);
			coiEvent.SetProperty("COLS", cols);
			coiEvent.SetProperty("DATA", result);
			return true;
		}

		private static object GetDeactivationInfo(ICoiEvent coiEvent)
		{
			// LOCATION is an address string resolved through the Excel wrapper. With no
			// deactivation data the macro returns false and sets nothing.
			DeactivationData data = LeoExcelApp.GetDeactivationData(_excel.GetRange(coiEvent.GetProperty("LOCATION") as string));
			if (data == null)
			{
				return false;
			}

			coiEvent.SetProperty("FORMULA", data.Formula);
			coiEvent.SetProperty("ORIGINAL_VALUE", data.OriginalValue);
			return true;
		}

		private static object StartApp(ICoiEvent coiEvent)
		{
			// PARAMETERS is wrapped as the single element of the argument array.
			object[] args = { coiEvent.GetProperty("PARAMETERS") };
			return StartOnlineApplication((string)coiEvent.GetProperty("APP"), args);
		}

		private static object RunApp(ICoiEvent coiEvent)
		{
			object[] args = { coiEvent.GetProperty("PARAMETERS") };
			return RunOnlineApplication((string)coiEvent.GetProperty("APP"), args);
		}

		private static object RunAutokey(ICoiEvent coiEvent)
		{
			// Unlike StartApp and RunApp, this does not go through ExecuteApplication, so it
			// checks online status itself and has no edit-mode check or alert handling.
			if (!_fendemex.GetOnline())
			{
				return false;
			}

			object[] args = { coiEvent.GetProperty("PARAMETERS") };
			return _fendemex.FdsApi.RunAutoKey((string)coiEvent.GetProperty("APP"), ref args);
		}

		/// <summary>
		/// Returns false without starting anything when the application is not running. Otherwise
		/// the reference is renewed before its online state is read.
		/// </summary>
		private static object IsOnline(ICoiEvent coiEvent)
		{
			if (!FendemexApi.IsFendemexRunning())
			{
				return false;
			}

			_fendemex.RenewReference();
			return _fendemex.FdsApi.IsOnline;
		}

		private static object GetOnline(ICoiEvent coiEvent)
		{
			return _fendemex.GetOnline();
		}

		/// <summary>
		/// Logs off only if the application is running, and returns true in either case.
		/// </summary>
		private static object Logoff(ICoiEvent coiEvent)
		{
			if (FendemexApi.IsFendemexRunning())
			{
				_fendemex.RenewReference();
				_fendemex.FdsApi.DoLogoff();
			}
			return true;
		}

		private static object ActivateFendemex(ICoiEvent coiEvent)
		{
			_fendemex.RenewReference();
			FendemexApi.AllowSetForegroundWindow(_fendemex.FdsApi);
			_fendemex.FdsApi.ActivateFENDEMEX();
			return true;
		}

		private static object QuitFendemex(ICoiEvent coiEvent)
		{
			if (FendemexApi.IsFendemexRunning())
			{
				_fendemex.RenewReference();
				_fendemex.FdsApi.QuitFENDEMEX();
			}
			return true;
		}

		/// <summary>
		/// This setter and those that follow return the previous value, so a caller can restore it
		/// later.
		/// </summary>
		private static object SetProgressMeter(ICoiEvent coiEvent)
		{
			bool previous = ShowProgressMeter;
			ShowProgressMeter = (bool)coiEvent.GetProperty("PARAMETERS");
			return previous;
		}

		private static object SetAutoResizeSetting(ICoiEvent coiEvent)
		{
			var previous = _excel.AutoResizePerWrkBk;
			// PARAMETERS is unboxed as int and converted to the setting enum, and the previous
			// setting is returned.
			_excel.AutoResizePerWrkBk = (Constants.AutoResizeSetting)(int)coiEvent.GetProperty("PARAMETERS");
			return previous;
		}

		private static object GetAutoResizeSetting(ICoiEvent coiEvent)
		{
			return (int)_excel.AutoResizePerWrkBk;
		}

		private static object SetNowHandling(ICoiEvent coiEvent)
		{
			bool previous = ExcelNowHandler.NowHandlingEnabled.Value;
			ExcelNowHandler.NowHandlingEnabled.Value = (bool)coiEvent.GetProperty("PARAMETERS");
			return previous;
		}

		private static object GetSearchOrder(ICoiEvent coiEvent)
		{
			// Also writes RESULT directly; ProcessMacro then overwrites it with the same value.
			coiEvent.SetProperty(CoiEventResultPropertyName, _excel.WorkbookSearchOrder);
			return _excel.WorkbookSearchOrder;
		}

		private static object SetSearchOrder(ICoiEvent coiEvent)
		{
			var previous = _excel.WorkbookSearchOrder;
			_excel.WorkbookSearchOrder = (Constants.SearchOrderSetting)coiEvent.GetProperty("PARAMETERS");
			return previous;
		}

		private static object SetFilterSaverWorkbookSetting(ICoiEvent coiEvent)
		{
			var previous = _excel.FilterSaverWorkbook;
			_excel.FilterSaverWorkbook = (Constants.FilterSaverSetting)(int)coiEvent.GetProperty("PARAMETERS");
			return previous;
		}

		private static object GetFilterSaverWorkbookSetting(ICoiEvent coiEvent)
		{
			return (int)_excel.FilterSaverWorkbook;
		}

		private static object SetAutoColorCaching(ICoiEvent coiEvent)
		{
			bool previous = _autoColorDisableUdf;
			_autoColorDisableUdf = (bool)coiEvent.GetProperty("PARAMETERS");
			return previous;
		}
		#endregion

		#region Refresh

		private void ProcessUdf(ICoiEvent coiEvent)
		{
			// While auto-color caching is active, every function evaluation returns #CALC without
			// reading the cache or fetching.
			if (_autoColorDisableUdf)
			{
				coiEvent.SetProperty(CoiEventResultPropertyName, Constants.ErrCalc);
				return;
			}

			string name = coiEvent.GetProperty("NAME") as string;
			object result = null;
			// CYDADEX and FDSREPORT give #CALC unless an audit or a table refresh for that
			// formula type is in progress.
			if (name == "CYDADEX" || name == "FDSREPORT")
			{
				// An audit in progress takes priority over a table refresh for CYDADEX; FDSREPORT
				// evaluations never reach the auditor.
				if (name == "CYDADEX" && _tableAuditor != null)
				{
					result = _tableAuditor.ProcessAuditableCydaDex(coiEvent);
				}
				else if (_tableRefresher == null || !_tableRefresher.IsFormulaToRefresh(name))
				{
					result = Constants.ErrCalc;
				}
				else
				{
					result = _tableRefresher.ProcessCydaDex(coiEvent);
				}
			}
			else
			{
				// Symbol and request are trimmed, and a null value stays null.
				string symbol = coiEvent.GetProperty("SYMBOL") as string;
				if (symbol != null)
				{
					symbol = symbol.Trim();
				}

				string request = coiEvent.GetProperty("REQUEST") as string;
				if (request != null)
				{
					request = request.Trim();
				}

				var coiEvent2 = coiEvent as ICoiEvent2;
				// The legacy flag is read only when the event has that property, and it is
				// converted with Convert.ToBoolean.
				if (name == "FDSLIVE")
				{
					bool isLegacyFdsliveFormula = false;
					if (coiEvent2.PropertyExists("IS_LEGACY_FDSLIVE_FORMULA"))
					{
						isLegacyFdsliveFormula = Convert.ToBoolean(coiEvent.GetProperty("IS_LEGACY_FDSLIVE_FORMULA"));
					}
					result = FdsLive(symbol, request, isLegacyFdsliveFormula);
				}
				else
				{
					object[] parameters = null;
					// PARAMETERS is read only when the event supports PropertyExists and has the
					// property; any value that is not object[] becomes null.
					if (coiEvent2 != null && coiEvent2.PropertyExists("PARAMETERS"))
					{
						parameters = coiEvent.GetProperty("PARAMETERS") as object[];
					}
					result = ProcessUdf(name, symbol, request, parameters);
				}
			}

			coiEvent.SetProperty(CoiEventResultPropertyName, result);
		}

		private object FdsLive(object identifier, object formula, bool isLegacyFdsliveFormula)
		{
			try
			{
				if (_logEachFdslive)
				{
					Log.Debug(string.Format("FDSLIVE called with identifier: {0}, formula: {1} and isLegacyFdsliveFormula: {2}", identifier, formula, isLegacyFdsliveFormula));
				}

				var result = _excel.WorksheetFunction.RTD("FDSLIVE.RtdServer", null, identifier, formula);

				if (isLegacyFdsliveFormula && !_willPromptToUpgradeFdsliveFormulas)
				{
					Range caller = _excel.Caller;
					Workbook wkb = caller.GetParentWb();
					Worksheet ws = caller.Worksheet;
					if (!HavePromptedForThisWkb(wkb) && !ws.ProtectContents && ShouldPromptForThisWkb(wkb))
					{
						// The pending flag is set and the workbook recorded before the prompt is
						// posted, so other cells that evaluate before the prompt appears do not
						// schedule a second one.
						_willPromptToUpgradeFdsliveFormulas = true;
						_promptedForWkb.Add(wkb.FullName);
						SignalLegacyFdsliveFormula(wkb);
					}
				}

				return IsResultNA(result) ? Constants.ErrNa : result;
			}
			catch (Exception ex)
			{
				Log.Error("FDSLIVE evaluation error", ex);
				return Constants.ErrValue;
			}
		}

		/// <summary>
		/// A null workbook or an empty full name counts as not yet prompted.
		/// </summary>
		private static bool HavePromptedForThisWkb(Workbook wkb)
		{
			if (wkb == null)
			{
				return false;
			}

			string fullName = wkb.FullName;
			if (string.IsNullOrEmpty(fullName))
			{
				return false;
			}

			return _promptedForWkb.Contains(fullName);
		}

		private bool IsResultNA(object result)
		{
			string text = result as string;
			return text != null && text.Equals("@NA", StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Core =FDS evaluation. It prepares arguments, builds the query, gets a result according
		/// to _mode, then shapes it for the calling range. Early #CALC returns skip that shaping.
		/// </summary>
		private object ProcessUdf(string name, string symbol, string request, object[] parameters)
		{
			try
			{
				Range caller = _excel.Caller;
				// Output is non-dynamic when Excel is not dynamic-array aware or the caller is
				// part of an array formula; otherwise it is dynamic.
				ArrayOutputMode outputMode = !_excel.IsDynamicArrayAware || caller.SafeHasArray()
					? ArrayOutputMode.NonDynamicArray
					: ArrayOutputMode.DynamicArray;
				Workbook callerWb;
				object result = null;
				// Only FDSR results are transposed.
				bool shouldTranspose = name.Equals("FDSR");

				if (parameters != null)
				{
					// Date arguments are converted before quote marks are fixed, and only when
					// parameters exist.
					ProcessDateArguments(ref parameters);
					FixArgumentQuotationMarksIfNecessary(ref parameters);
				}

				var fdsQuery = new FdsFormula(symbol, request, parameters);
				// An unresolved query returns #CALC without reading the cache.
				if (fdsQuery.Unresolved)
				{
					return Constants.ErrCalc;
				}

				switch (_mode)
				{
					case Constants.UdfMode.Standard:
						// Standard mode: a cell in an inactive workbook reads that workbook's
						// cache. In the active workbook the order is cache only, then a cached
						// NOW-truncated result, then a fetch when AutoRecalc is on, and otherwise
						// #CALC.
						callerWb = caller.GetParentWb();
						if (callerWb != _excel.ActiveWorkbook)
						{
							result = GetInactiveCacheResult(callerWb, fdsQuery);
						}
						else
						{
							_cache.LoadActiveCache();
							if (!_cache.ActiveCache.TryGetResult(fdsQuery, WorkbookCache.GetMode.CacheOnly, out result))
							{
								object nowDerivedResult;
								if (IsCachedAsNowDerived(fdsQuery, out nowDerivedResult))
								{
									result = nowDerivedResult;
								}
								else if (_autoCalc.Value)
								{
									result = _cache.ActiveCache.GetResult(fdsQuery);
								}
								else
								{
									return Constants.ErrCalc;
								}
							}
						}
						break;

					case Constants.UdfMode.Queue:
						if (_excel.CancelRequested)
						{
							return Constants.ErrCalc;
						}

						// With CacheOnQueue on and a day-value request, WasPreviouslyRefreshed
						// records this cell's first query; its return value is not used here.
						if (_cacheOnQueue.Value && ExcelNowHandler.ParseForDayValue(request))
						{
							string previousQuery;
							WasPreviouslyRefreshed(new RefreshRequest(caller.SafeGetAddress(includeWorkbook: true), fdsQuery.QueryKey), out previousQuery);
						}

						// Every queued evaluation counts toward progress. #CALC is returned unless
						// the refresh is limited to a selection and the result is already cached,
						// in which case the cached value is shaped and returned. & evaluates both
						// operands, which are already computed.
						_fdsCodesCurrentlyRefreshing++;
						bool foundInCache = _cache.ActiveCache.TryGetResult(fdsQuery, WorkbookCache.GetMode.QueueUpdate, out result);
						if (!(_excel.UserSelectionExists & foundInCache))
						{
							return Constants.ErrCalc;
						}
						break;

					case Constants.UdfMode.Refresh:
						if (_excel.CancelRequested)
						{
							return Constants.ErrCalc;
						}

						callerWb = caller.GetParentWb();
						if (callerWb != _excel.ActiveWorkbook)
						{
							result = GetInactiveCacheResult(callerWb, fdsQuery);
						}
						else
						{
							bool hasResult = _cache.ActiveCache.TryGetResult(fdsQuery, WorkbookCache.GetMode.CacheOnly, out result);
							string truncRequest;
							// NOW-derived case: if this cell was seen earlier in the refresh with
							// a different query key, the earlier query is kept and #VALUE is
							// returned. The truncated query is also stored as #VALUE and a warning
							// is raised once.
							if (!hasResult && IsNowDerived(request, out truncRequest))
							{
								string previousQuery;
								var refreshRequest = new RefreshRequest(caller.SafeGetAddress(includeWorkbook: true), fdsQuery.QueryKey);
								if (WasPreviouslyRefreshed(refreshRequest, out previousQuery) && fdsQuery.QueryKey != previousQuery)
								{
									fdsQuery = new FdsFormula(fdsQuery.Symbol, previousQuery, null);
									hasResult = true;
									result = Constants.ErrValue;
									var truncatedQuery = new FdsFormula(symbol, truncRequest, parameters);
									_cache.ActiveCache.AddResult(truncatedQuery, Constants.ErrValue);
									ShowNowDerivedWarning();
								}
							}

							bool outsideRefreshRange = false;
							if (!hasResult)
							{
								// Cells outside the refresh range are not fetched. They get a
								// cached NOW-truncated result when one exists, and #CALC
								// otherwise.
								outsideRefreshRange = !_excel.IsInRefreshRange(caller);
								object nowDerivedResult;
								if (outsideRefreshRange && IsCachedAsNowDerived(fdsQuery, out nowDerivedResult))
								{
									hasResult = true;
									result = nowDerivedResult;
									ShowNowDerivedWarning();
								}
							}

							if (!hasResult)
							{
								if (outsideRefreshRange)
								{
									return Constants.ErrCalc;
								}

								// When no result is available yet, the cell is counted, recorded
								// as a dependent if tracking is on, and given #CALC.
								// ResolveDependents later recalculates such cells in further
								// passes.
								if (!_cache.ActiveCache.TryGetResult(fdsQuery, WorkbookCache.GetMode.Latest, out result))
								{
									_fdsCodesCurrentlyRefreshing++;
									if (_excel.TrackingDependents)
									{
										_excel.AddDependent(caller);
									}
									return Constants.ErrCalc;
								}
							}

							object hyperlinks;
							// A non-audit hyperlink forces non-dynamic output, so the result fills
							// the caller's own range, and that range is marked for the new links.
							// Without one, old audit links and hyperlinks on the range are
							// checked.
							_cache.ActiveCache.TryGetHyperlink(fdsQuery, out hyperlinks);
							bool hasHyperlinks = ContainsHyperlinkData(hyperlinks);
							if (hasHyperlinks)
							{
								outputMode = ArrayOutputMode.NonDynamicArray;
							}

							// A resize is recorded only for non-dynamic output while resizing is
							// enabled.
							if (_arrayResize && outputMode == ArrayOutputMode.NonDynamicArray)
							{
								DetermineResizeNeed(result, caller, shouldTranspose);
							}

							if (hasHyperlinks)
							{
								_excel.MarkRangeForNewHyperlink(caller, hyperlinks, shouldTranspose);
							}
							else
							{
								_excel.CheckOldAuditAndHyperlinksOnRange(caller);
							}
						}
						break;
				}

				// Final shaping: empty arrays become null. A #VALUE result with NOW handling fills
				// the caller's shape; otherwise non-dynamic output is fitted to the caller range
				// and dynamic output keeps its natural shape, transposed for FDSR.
				result = HandleEmptyArrays(result);
				return ResultIsValueError(result)
					? AdjustValueErrorToMatchRange(caller)
					: outputMode == ArrayOutputMode.NonDynamicArray
						? AdjustResultToMatchRange(result, caller, shouldTranspose)
						: AdjustResultForDynamicArrays(result, shouldTranspose);
			}
			catch (Exception ex)
			{
				// Any exception during evaluation returns #NUM.
				Log.Error("Unable to return value for =FDS function", ex);
				return Constants.ErrNum;
			}
		}

		/// <summary>
		/// Jagged and 1D arrays are cast to object[] and their items processed recursively; a 1D
		/// array left with no items becomes null. A multi-dimensional array becomes null only when
		/// it has no elements. Example: an empty object[] gives null, and {empty object[], "a"}
		/// gives {null, "a"}.
		/// </summary>
		public static object HandleEmptyArrays(object input)
		{
			if (input == null || !input.GetType().IsArray)
			{
				return input;
			}

			if (input.GetType().GetElementType().IsArray || ((Array)input).Rank == 1)
			{
				var items = (object[])input;
				for (int i = 0; i < items.Length; i++)
				{
					items[i] = HandleEmptyArrays(items[i]);
				}

				if (items.Length == 0)
				{
					return null;
				}
				return items;
			}

			if (((Array)input).Length == 0)
			{
				return null;
			}
			return input;
		}

		private static bool ResultIsValueError(object result)
		{
			try
			{
				// A reference comparison with the shared #VALUE object, which counts only when NOW
				// handling is enabled.
				return ExcelNowHandler.NowHandlingEnabled.Value && result == Constants.ErrValue;
			}
			catch (Exception ex)
			{
				Log.Error("NowHandlingError", ex);
				return false;
			}
		}

		/// <summary>
		/// Examples: a single-cell caller gets a scalar #VALUE; a 3-by-2 caller gets a 3-by-2 array
		/// filled with #VALUE.
		/// </summary>
		private static object AdjustValueErrorToMatchRange(Range caller)
		{
			try
			{
				if (caller.Cells.Count == 1)
				{
					return Constants.ErrValue;
				}

				var errors = new object[caller.Rows.Count, caller.Columns.Count];
				for (int row = 0; row < caller.Rows.Count; row++)
				{
					for (int col = 0; col < caller.Columns.Count; col++)
					{
						errors[row, col] = Constants.ErrValue;
					}
				}
				return errors;
			}
			catch (Exception ex)
			{
				Log.Error("NowHandlingError", ex);
				return Constants.ErrValue;
			}
		}

		/// <summary>
		/// If the inactive workbook's cache gives #CALC for a NOW-derived request, the lookup is
		/// retried with the truncated request.
		/// </summary>
		private object GetInactiveCacheResult(Workbook callerWb, FdsFormula fdsQuery)
		{
			object result = _cache.GetInactiveResult(callerWb, fdsQuery);
			string truncRequest;
			if (result == Constants.ErrCalc && IsNowDerived(fdsQuery.Request, out truncRequest))
			{
				var truncatedQuery = new FdsFormula(fdsQuery.Symbol, truncRequest, null);
				result = _cache.GetInactiveResult(callerWb, truncatedQuery);
			}
			return result;
		}

		/// <summary>
		/// Returns a cached result for the NOW-truncated form of the request. It is false when NOW
		/// handling is off, the request is not NOW-derived, or nothing is cached.
		/// </summary>
		private bool IsCachedAsNowDerived(FdsFormula formula, out object result)
		{
			result = null;
			try
			{
				if (!ExcelNowHandler.NowHandlingEnabled.Value)
				{
					return false;
				}

				string truncRequest;
				if (!IsNowDerived(formula.Request, out truncRequest))
				{
					return false;
				}

				var truncatedQuery = new FdsFormula(formula.Symbol, truncRequest, null);
				object cachedResult;
				if (_cache.ActiveCache.TryGetResult(truncatedQuery, WorkbookCache.GetMode.CacheOnly, out cachedResult))
				{
					result = cachedResult;
					return true;
				}
			}
			catch (Exception ex)
			{
				Log.Error("NowHandlingError", ex);
			}
			return false;
		}

		/// <summary>
		/// Records the first query for each address and returns false; later calls for that address
		/// return true with the first query. Example: a cell first seen with key K1 gives false;
		/// seen again with K2 it gives true and K1. An empty address always gives false.
		/// </summary>
		private bool WasPreviouslyRefreshed(RefreshRequest refreshInfo, out string prevQuery)
		{
			prevQuery = "";
			try
			{
				if (!ExcelNowHandler.NowHandlingEnabled.Value)
				{
					return false;
				}

				string address = refreshInfo.Address;
				if (string.IsNullOrEmpty(address))
				{
					return false;
				}

				RefreshRequest previousRequest;
				if (_refreshesByAddress.TryGetValue(address, out previousRequest))
				{
					prevQuery = previousRequest.FdsQuery;
					return true;
				}

				_refreshesByAddress[address] = refreshInfo;
			}
			catch (Exception ex)
			{
				Log.Error("NowHandlingError", ex);
			}
			return false;
		}

		/// <summary>
		/// Refresh mode shares one time snapshot across the refresh through _timeSnapshot; other
		/// modes parse without it.
		/// </summary>
		private bool IsNowDerived(string request, out string truncRequest)
		{
			truncRequest = "";
			try
			{
				if (!ExcelNowHandler.NowHandlingEnabled.Value)
				{
					return false;
				}

				return _mode == Constants.UdfMode.Refresh
					? ExcelNowHandler.ParseWithTimeSnapshot(request, out truncRequest, ref _timeSnapshot)
					: ExcelNowHandler.ParseForTimeValue(request, out truncRequest);
			}
			catch (Exception ex)
			{
				Log.Error("NowHandlingError - Simplifying dates failed for request " + request, ex);
				return false;
			}
		}

		/// <summary>
		/// The first non-empty link decides the result: 2D arrays are scanned row by row, 1D arrays
		/// in order, and any other value is taken as a string.
		/// </summary>
		private static bool ContainsHyperlinkData(object auditLinks)
		{
			if (auditLinks == null)
			{
				return false;
			}

			string firstLink = null;
			if (auditLinks is object[,])
			{
				var links = auditLinks as object[,];
				int rowUpper = links.GetUpperBound(0);
				int colUpper = links.GetUpperBound(1);
				for (int row = links.GetLowerBound(0); row <= rowUpper && firstLink == null; row++)
				{
					for (int col = links.GetLowerBound(1); col <= colUpper; col++)
					{
						string link = links[row, col] as string;
						if (!string.IsNullOrEmpty(link))
						{
							firstLink = link;
							break;
						}
					}
				}
			}
			else if (auditLinks is object[])
			{
				var links = auditLinks as object[];
				for (int i = 0; i < links.Length; i++)
				{
					string link = links[i] as string;
					if (!string.IsNullOrEmpty(link))
					{
						firstLink = link;
						break;
					}
				}
			}
			else
			{
				firstLink = auditLinks as string;
			}

			if (string.IsNullOrEmpty(firstLink))
			{
				return false;
			}

			// The check is case-insensitive after lowering. Example: "…DISPLAY_STRING=AUDIT…"
			// gives false, and any other non-empty first link gives true.
			return !firstLink.ToLower().Contains("display_string=audit");
		}

		/// <summary>
		/// Only the first two arguments are examined. A double of 10000 or more becomes a date
		/// string, smaller doubles are kept, and other non-string values become null. Example:
		/// 45000.0 is converted, while 2020.0 is left as a number.
		/// </summary>
		private static void ProcessDateArguments(ref object[] parameters)
		{
			for (int i = 0; i < parameters.Length && i < 2; i++)
			{
				if (parameters[i] == null)
				{
					continue;
				}

				if (parameters[i] is double)
				{
					double value = Convert.ToDouble(parameters[i]);
					if (value >= 10000d)
					{
						parameters[i] = OfficeApplication.JulianToDateStr(value);
					}
				}
				else if (!(parameters[i] is string))
				{
					parameters[i] = null;
				}
			}
		}

		private static void FixArgumentQuotationMarksIfNecessary(ref object[] parameters)
		{
			if (AtlasProductValidity.IsAtlasFeatureActive("LeoFixQuotationMarks"))
			{
				FixArgumentQuotationMarks(ref parameters);
			}
		}

		/// <summary>
		/// An argument that starts and ends with a double quote gets single quotes instead; inner
		/// quotes are left as they are. Example: "\"ABC\"" becomes "'ABC'", and a bare pair of
		/// quotes becomes "''".
		/// </summary>
		private static void FixArgumentQuotationMarks(ref object[] parameters)
		{
			for (int i = 0; i < parameters.Length; i++)
			{
				string argument = parameters[i] as string;
				if (argument != null && argument.Length >= 2)
				{
					int firstQuote = argument.IndexOf('"');
					int lastQuote = argument.LastIndexOf('"');
					if (firstQuote == 0 && lastQuote == argument.Length - 1)
					{
						parameters[i] = "'" + argument.Substring(1, argument.Length - 2) + "'";
					}
				}
			}
		}

		/// <summary>
		/// Records a resize when the result's shape differs from the caller's; #NUM and #VALUE are
		/// never resized.
		/// </summary>
		private void DetermineResizeNeed(object result, Range caller, bool shouldTranspose)
		{
			if (result == Constants.ErrNum || result == Constants.ErrValue)
			{
				return;
			}

			int resultRows;
			int resultCols;
			if (result is object[])
			{
				var items = result as object[];
				// The XOR means the orientation fits when the caller is vertical and the result is
				// not transposed, or horizontal and transposed. Example: 5 items in A1:A5 without
				// transpose need no resize; in A1:A3 they are recorded as 5 by 1.
				if (items.Length == caller.Count && (caller.IsVerticalArray() ^ shouldTranspose))
				{
					return;
				}

				if (shouldTranspose)
				{
					resultRows = 1;
					resultCols = items.Length;
				}
				else
				{
					resultRows = items.Length;
					resultCols = 1;
				}
			}
			else if (result is object[,])
			{
				var table = result as object[,];
				if (!shouldTranspose)
				{
					if (table.GetLength(0) == caller.Rows.Count && table.GetLength(1) == caller.Columns.Count)
					{
						return;
					}
					resultRows = table.GetLength(0);
					resultCols = table.GetLength(1);
				}
				else
				{
					if (table.GetLength(1) == caller.Rows.Count && table.GetLength(0) == caller.Columns.Count)
					{
						return;
					}
					resultRows = table.GetLength(1);
					resultCols = table.GetLength(0);
				}
			}
			else
			{
				// A scalar result in a multi-cell caller is recorded as a 1-by-1 resize.
				if (caller.Count == 1)
				{
					return;
				}
				resultRows = 1;
				resultCols = 1;
			}

			var resizeData = new ArrayResizeData { CallingRange = caller, ResultRows = resultRows, ResultCols = resultCols };
			// Entries with a null formula are ignored, and duplicates are dropped according to
			// ArrayResizeData's equality.
			if (resizeData.Formula != null && !_resizableArrays.Contains(resizeData))
			{
				_resizableArrays.Add(resizeData);
			}
		}

		/// <summary>
		/// FDSR tables are transposed before fitting. A table is cropped, or padded with nulls, to
		/// the range size. Example: a 2-by-3 result in a 3-by-2 range copies the overlapping 2-by-2
		/// block and leaves the rest null.
		/// </summary>
		public static object AdjustResultToMatchRange(object result, Range rng, bool shouldTranspose)
		{
			if (rng == null)
			{
				return result;
			}

			if (result is object[,])
			{
				int rows = rng.Rows.Count;
				int cols = rng.Columns.Count;
				if (shouldTranspose)
				{
					result = LeoExcelApp.Transpose(result as object[,]);
				}

				var table = result as object[,];
				if (table.GetLength(0) != rows || table.GetLength(1) != cols)
				{
					var adjusted = new object[rows, cols];
					for (int row = 0; row < table.GetLength(0) && row < rows; row++)
					{
						for (int col = 0; col < table.GetLength(1) && col < cols; col++)
						{
							adjusted[row, col] = table[row, col];
						}
					}
					return adjusted;
				}
			}
			else
			{
				if (result is object[])
				{
					return Adjust1DArray(result as object[], rng.Rows.Count, rng.Columns.Count);
				}

				// A scalar in a multi-cell range goes into the first cell and the others stay
				// null. A multi-row range gets a 2D array, and a single row gets a 1D array.
				int cellCount = rng.Count;
				if (cellCount > 1)
				{
					int rows = rng.Rows.Count;
					if (rows > 1)
					{
						var table = new object[rows, rng.Columns.Count];
						table[0, 0] = result;
						return table;
					}

					var items = new object[cellCount];
					items[0] = result;
					return items;
				}
			}
			return result;
		}

		public static object AdjustResultForDynamicArrays(object result, bool shouldTranspose)
		{
			if (result is object[,])
			{
				if (!shouldTranspose)
				{
					return result;
				}
				return LeoExcelApp.Transpose(result as object[,]);
			}

			// A 1D result becomes a column of n rows by 1, or, when transposed, a 1D row of n
			// items.
			if (result is object[])
			{
				var items = result as object[];
				return Adjust1DArray(items, shouldTranspose ? 1 : items.Length, shouldTranspose ? items.Length : 1);
			}

			return result;
		}

		/// <summary>
		/// With more than one row, the items fill the first column, cropped to the row count.
		/// Otherwise the array is cropped or padded to cols. Example: 3 items with 1 row and 5
		/// columns give 5 items, the last two null.
		/// </summary>
		private static object Adjust1DArray(object[] array, int rows, int cols)
		{
			if (rows > 1)
			{
				var table = new object[rows, cols];
				for (int i = 0; i < array.Length && i < rows; i++)
				{
					table[i, 0] = array[i];
				}
				return table;
			}

			if (array.Length != cols)
			{
				var adjusted = new object[cols];
				Array.Copy(array, adjusted, Math.Min(array.Length, cols));
				return adjusted;
			}

			return array;
		}

		/// <summary>
		/// Ignored while a prompt is pending. The workbook name must be given and belong to an open
		/// workbook.
		/// </summary>
		private void HandleSignalLegacyFdsliveFormula(ICoiEvent evt)
		{
			try
			{
				if (_willPromptToUpgradeFdsliveFormulas)
				{
					return;
				}

				string workbookName = evt.GetProperty("WORKBOOK") as string;
				if (string.IsNullOrEmpty(workbookName))
				{
					Log.Error("No workbook name provided for legacy FDSLIVE formula replacement.");
					return;
				}

				Workbook wkb = _excel.FindOpenWorkbook(workbookName, true);
				if (wkb == null)
				{
					Log.Error(workbookName + " workbook not found for legacy FDSLIVE formula replacement.");
					return;
				}

				_willPromptToUpgradeFdsliveFormulas = true;
				SignalLegacyFdsliveFormula(wkb);
			}
			catch (Exception ex)
			{
				Log.Error("Error signaling legacy FDSLIVE formula", ex);
			}
		}

		private void SignalLegacyFdsliveFormula(Workbook wkb)
		{
			try
			{
				// The prompt is posted to the current dispatcher at ApplicationIdle priority, so
				// it appears after the current evaluation returns rather than inside the worksheet
				// function call.
				Dispatcher.CurrentDispatcher.BeginInvoke(new System.Action(() => ShowLegacyFdsliveUpgradePrompt(wkb)), DispatcherPriority.ApplicationIdle);
			}
			catch (Exception ex)
			{
				Log.Error("Error converting legacy FDSLIVE formulas", ex);
			}
		}

		private bool ShouldPromptForThisWkb(Workbook wkb)
		{
			try
			{
				// The opt-out is a boolean document property. A missing property, a value other
				// than true, or an error reading it all lead to a prompt.
				var documentProperty = _excel.GetDocumentProperty(DocPropToPreventPrompt, wkb);
				return documentProperty?.Value != true;
			}
			catch (Exception ex)
			{
				Log.Error("Error checking if should prompt for legacy FDSLIVE upgrade", ex);
			}
			return true;
		}

		private void ShowLegacyFdsliveUpgradePrompt(Workbook wkb)
		{
			try
			{
				string[] buttons = { "Yes", "No" };
				// The owner is the first workbook window's handle when available; otherwise
				// Excel's main window is used and the error is logged.
				IntPtr owner = _excel.Hwnd;
				try
				{
					if (wkb.Windows.Count > 0)
					{
						dynamic workbookWindow = wkb.Windows[1];
						owner = new IntPtr(workbookWindow.Hwnd);
					}
				}
				catch (Exception ex)
				{
					Log.Error("Error getting window handle for workbook. Defaulting to Excel application window.", ex);
				}

				// In the callback, a ticked checkbox stores the opt-out property and Yes (button
				// index 0) replaces the formulas. The pending flag is cleared in a finally, so a
				// later legacy formula can prompt again.
				CustomDialog.ShowToastWithCheckBox(
					"Legacy FDSLIVE formulas are detected. They will display as \"=BelreVoLive.RTDFunction.1.FDSLIVE\". To convert the formulas now, select Yes. To convert them later, select No. \n\nYou can convert them later by selecting 'Insert Formula > Update legacy FDSLIVE formulas' to have the formulas display as \"=FDSLIVE\". \n\nPlease save your file.",
					"Legacy FDSLIVE Formulas",
					buttons,
					IconType.Warning,
					0,
					1,
					true,
					"Do not show this message again for this workbook. Please save your file once you’ve checked this option.",
					owner,
					15000,
					result =>
					{
						try
						{
							if (result.IsCheckBoxChecked)
							{
								_excel.SetDocumentProperty(DocPropToPreventPrompt, true, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeBoolean, wkb);
							}
						}
						catch (Exception ex)
						{
							Log.Error("Error processing 'Do not show again' checkbox", ex);
						}

						try
						{
							if (result.ButtonIndex == 0)
							{
								ReplaceLegacyFdsliveFormulas(wkb);
							}
						}
						catch (Exception ex)
						{
							Log.Error("Error replacing legacy FDSLIVE formulas", ex);
						}
						finally
						{
							_willPromptToUpgradeFdsliveFormulas = false;
						}
					});
			}
			catch (Exception ex)
			{
				Log.Error("Error showing legacy FDSLIVE upgrade prompt", ex);
			}
		}

		public void UpgradeLegacyFdslive(ICoiEvent e)
		{
			try
			{
				// Asks with a message box; only Yes replaces the legacy formulas, in the active
				// workbook.
				if (System.Windows.MessageBox.Show("Would you like to update legacy FDSLIVE formulas to the new version?\n\nPlease save your file afterwards.",
					"Update FDSLIVE Formulas", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
				{
					ReplaceLegacyFdsliveFormulas(null);
				}
			}
			catch (Exception ex)
			{
				Log.Error(ex);
			}
		}

		private void ReplaceLegacyFdsliveFormulas(Workbook wkb = null)
		{
			try
			{
				var stopwatch = Stopwatch.StartNew();
				if (wkb == null)
				{
					wkb = _excel?.ActiveWorkbook;
					if (wkb == null)
					{
						Log.Warn("No active workbook found.");
						return;
					}
				}

				// Filters are saved before any replacement and restored in the finally, even if a
				// sheet fails.
				IFilterSaver filterSaver = FilterSaver.Create(true, _excel, false, null);
				try
				{
					foreach (Worksheet sheet in LeoExcelApp.GetNonCacheWorksheets(wkb.Worksheets))
					{
						// Protected sheets and sheets without a used range are skipped.
						if (sheet.ProtectContents)
						{
							continue;
						}

						Range usedRange = sheet.UsedRange;
						if (usedRange == null)
						{
							continue;
						}

						Log.Debug("Replacing legacy FDSLIVE formulas on " + usedRange.SafeGetAddress(includeWorkbook: true));
						Range formulaCells = usedRange.GetSpecialCells(XlCellType.xlCellTypeFormulas, null);
						if (formulaCells == null)
						{
							continue;
						}

						// Replaces the legacy function prefix in formula cells as a partial match,
						// searching by rows, without matching case. A failure on one sheet is
						// logged and the other sheets are still processed.
						try
						{
							((dynamic)formulaCells).Replace("BelreVoLive.RTDFunction.1.FDSLIVE(", "FDSLIVE(", XlLookAt.xlPart, XlSearchOrder.xlByRows, false, false, false, false, 1);
						}
						catch (Exception ex)
						{
							Log.Error("Error replacing legacy FDSLIVE formulas on sheet " + sheet.Name, ex);
						}
					}
				}
				finally
				{
					filterSaver.RestoreFilters(false);
				}

				Log.Info(string.Format("Legacy FDSLIVE formulas replaced in {0:0.0} seconds.", stopwatch.Elapsed.TotalSeconds));
				_excel.SelectedRange?.Select();
			}
			catch (Exception ex)
			{
				Log.Error("Error replacing legacy FDSLIVE formulas", ex);
			}
		}

		/// <summary>
		/// Only sets the flag. A running refresh checks CancelRequested between steps and stops at
		/// the next check.
		/// </summary>
		private static void CancelRefresh(ICoiEvent evt)
		{
			_excel.CancelRequested = true;
		}

		private void RefreshFdsAll(ICoiEvent evt)
		{
			RefreshFds(evt, Constants.RefreshScope.Workbook);
		}

		private void RefreshFdsSelected(ICoiEvent evt)
		{
			RefreshFds(evt, Constants.RefreshScope.Selection);
		}

		private void RefreshFdsWorksheet(ICoiEvent evt)
		{
			RefreshFds(evt, Constants.RefreshScope.Worksheet);
		}

		/// <summary>
		/// Entry point for =FDS refreshes. It decides who owns the metric tracker, saves Excel's
		/// state, and runs RefreshFdsImpl once per scope unit.
		/// </summary>
		private void RefreshFds(ICoiEvent evt, Constants.RefreshScope scope)
		{
			bool ownsMetricTracker = false;
			try
			{
				using (var opId = new ManagedOperationId())
				{
					var evt2 = (ICoiEvent2)evt;
					// True only when the event has IS_HARMONIZED_REFRESH set to true; other events
					// are refreshed as standalone ones.
					bool isHarmonizedRefresh = evt2.PropertyExists("IS_HARMONIZED_REFRESH") && (bool)evt2.GetProperty("IS_HARMONIZED_REFRESH");
					// A tracker that already exists was created by HarmonizedRefreshImpl and is
					// reused. Otherwise this call creates one and is responsible for sending and
					// clearing it.
					if (_refreshMetricTracker == null)
					{
						_refreshMetricTracker = GetRefreshMetricTracker(evt.ActionID, scope, false, opId.Value);
						ownsMetricTracker = true;
					}

					using (NewRefreshMetricTimer($"Refresh {scope.ToString()} =FDS formulas", "totalTime"))
					{
						if (!_excel.SaveStateAndSuppressInput())
						{
							return;
						}

						switch (scope)
						{
							case Constants.RefreshScope.Workbook:
								RefreshFdsImpl(false, isHarmonizedRefresh);
								break;
							case Constants.RefreshScope.Worksheet:
								// Each selected non-cache sheet is activated and its used range
								// selected, then refreshed as a selection.
								foreach (_Worksheet sheet in LeoExcelApp.GetNonCacheWorksheets(_excel.UserSelectedSheets))
								{
									sheet.Activate();
									sheet.UsedRange.Select();
									RefreshFdsImpl(true, isHarmonizedRefresh);
								}
								break;
							case Constants.RefreshScope.Selection:
								RefreshFdsImpl(true, isHarmonizedRefresh);
								break;
						}
					}
				}
			}
			catch (Exception ex)
			{
				Log.Error("Unable to refresh =FDS codes", ex);
				// No error dialog is shown after the user cancels; the error is only logged.
				if (!_excel.CancelRequested)
				{
					CustomDialog.ShowError(Properties.Resources.RefreshErrMsg + ":\n" + ex.Message);
				}
			}
			finally
			{
				_excel.RestoreState();
				if (ownsMetricTracker)
				{
					_refreshMetricTracker?.SendRefreshUsageLog();
					_refreshMetricTracker = null;
				}
			}
		}

		/// <summary>
		/// A workbook setting of None falls back to the global registry value; otherwise the
		/// workbook setting decides on or off.
		/// </summary>
		private bool UseFilterSaver()
		{
			var workbookSetting = _excel.FilterSaverWorkbook;
			if (workbookSetting == Constants.FilterSaverSetting.None)
			{
				return _filterSaverGlobal;
			}
			return workbookSetting == Constants.FilterSaverSetting.On;
		}

		/// <summary>
		/// Runs one refresh through timed steps. Every early return still reaches the finally,
		/// which resets the mode, per-refresh state and progress meter.
		/// </summary>
		private void RefreshFdsImpl(bool selected, bool isHarmonizedRefresh)
		{
			try
			{
				using (NewRefreshMetricTimer("Load Active Cache", "loadActiveCache"))
				{
					_cache.LoadActiveCache();
				}

				IFdsFql fetcher = _cache.ActiveCache.GetFetcher();
				using (var progressMeter = new LeoProgressMeter(_director, Properties.Resources.RefreshingFdsCodes, Properties.Resources.PreparingWorkbookMsg, fetcher, LeoProgressMeter.State.PreparingWorkbook))
				{
					// Published through the static field for CreateFetcher's cancel callback and
					// the warning helpers, and cleared in the finally.
					_progMeter = progressMeter;
					// Cancel sets the flag, asks Excel to abort, and marks the refresh as
					// cancelled by the user.
					progressMeter.Canceled += (sender, e) =>
					{
						_excel.CancelRequested = true;
						_excel.CheckAbort();
						_refreshMetricTracker?.SetRefreshStatus(RefreshResult.RefreshStatus.userCanceled);
					};

					using (NewRefreshMetricTimer("Initialize BelreVo connection", "initConnection"))
					{
						progressMeter.StartConnection(Properties.Resources.StartConnectingMsg);
						NotifySideBarOfRefresh(true);
						_excel.StatusBar = Properties.Resources.ConnectMsg;
						// The refresh stops if the fetcher cannot go online, or if the health
						// check fails and the user chooses Cancel.
						if (!fetcher.GetOnline())
						{
							return;
						}

						if (!FqlRequestsCanProceed())
						{
							return;
						}
					}

					using (NewRefreshMetricTimer("Set refresh options and load cached results", "refreshOptionsAndCache"))
					{
						// Per-refresh state is reset here: resize settings, recorded addresses,
						// queued requests, pending resizes, counters, the time snapshot and
						// hyperlinks.
						GetResizeSettingsFromServer();
						_refreshesByAddress.Clear();
						fetcher.ClearRequests();
						_resizableArrays.Clear();
						_fdsCodesCurrentlyRefreshing = 0;
						_timeSnapshot = null;
						_excel.UserSelectionExists = selected;
						_cache.ActiveCache.ClearHyperlinks();
						_dependencyLevel = 1;
						// A full refresh clears the whole cache, while a selection refresh keeps
						// results for cells outside the selection.
						if (!selected)
						{
							_cache.ActiveCache.Clear();
						}

						if (!_excel.IsDynamicArrayAware)
						{
							_excel.ResetIsDynamicArrayAware();
						}
					}

					using (NewRefreshMetricTimer("Find =FDS codes", "findFormula"))
					{
						progressMeter.StartFinding(Properties.Resources.FindEqualsFdsMsg);
						_excel.Calculation = XlCalculation.xlCalculationManual;
						_excel.StatusBar = Properties.Resources.FindEqualsFdsMsg + Properties.Resources.CancelMsg;
						IFilterSaver filterSaver = FilterSaver.Create(UseFilterSaver(), _excel, true, null);
						_excel.ScreenUpdating = false;

						var delayedActions = new DelayedAction();
						// Implicit intersection operators are removed only in dynamic-array aware
						// Excel when not disabled in the registry. The edits are queued during the
						// search and applied right after it.
						ExcelApplication.RangeFoundAction removeImplicitIntersection = _excel.IsDynamicArrayAware && !_disableImplicitIntersectionOperatorRemoval
							? new ExcelApplication.RangeFoundAction(rng => CheckImplicitIntersectionOperator(delayedActions, rng, Constants.FindAllEqualsFds.ExcludedFormulas))
							: null;
						_excel.FindFDSFormulas(removeImplicitIntersection, Constants.FindAllEqualsFds, _volatileCodeCheck);
						delayedActions.ExecuteActions();

						if (_excel.VolatileCodeDetected)
						{
							VolatileCodeWarning();
						}

						if (filterSaver.HasFilterErrors)
						{
							ProgressMeterWarnings.ShowFilterSaverWarning(filterSaver.WorksheetNamesWithFilterErrors, _excel, _progMeter);
						}

						filterSaver.RestoreFilters(true);

						if (_refreshMetricTracker != null)
						{
							FilterMetric filterMetrics = filterSaver.GetFilterMetrics();
							_refreshMetricTracker.AddTiming("saveFilter", filterMetrics.SaveTime, false);
							_refreshMetricTracker.AddTiming("restoreFilter", filterMetrics.RestoreTime, false);
							_refreshMetricTracker.FiltersSaved = filterMetrics.FiltersSaved;
							_refreshMetricTracker.FormulasCount = _excel.FDSCodesFound;
						}

						// When no formulas are found, the status is recorded and, for a harmonized
						// refresh, the completion log is cancelled.
						if (_excel.FDSCodesFound == 0)
						{
							_refreshMetricTracker?.SetRefreshStatus(RefreshResult.RefreshStatus.noFormulasFound);
							if (isHarmonizedRefresh)
							{
								_harmonizedCompletionLoggerEndParams.CancelLog = true;
							}
							return;
						}

						if (_excel.CancelRequested)
						{
							return;
						}
					}

					using (NewRefreshMetricTimer("Queue first-pass requests on-line", "queuePass"))
					{
						// Example: "START|SELECTED|C:\work\Model.xlsx|4242" for a selection
						// refresh in process 4242.
						fetcher.BeginRefresh(string.Format("START|{0}|{1}|{2}", selected ? "SELECTED" : "ALL", _excel.ActiveWorkbook.FullName, Process.GetCurrentProcess().Id));
						LogFdsRefreshUsage(selected);
						progressMeter.StartQueueing(Properties.Resources.QueueMsg);
						_excel.StatusBar = Properties.Resources.QueueMsg + Properties.Resources.CancelMsg;
						// In Queue mode, CalculateFdsRanges recalculates the found formulas. Each
						// ProcessUdf call then queues its request and mostly returns #CALC.
						_mode = Constants.UdfMode.Queue;
						_excel.CalculateFdsRanges();
						if (_excel.ScreenWasUpdating)
						{
							_excel.ScreenUpdating = true;
						}

						// With nothing queued there is nothing to fetch, and the refresh ends
						// here.
						if (_excel.CancelRequested || !fetcher.HasQueuedRequests())
						{
							return;
						}
					}

					using (NewRefreshMetricTimer("Retrieve first-pass results", RefreshResult.GetRetrievePassMetricName(_dependencyLevel), true))
					{
						string message = RefreshMessage(_fdsCodesCurrentlyRefreshing, _excel.FDSCodesFound, 1, false);
						progressMeter.StartUpdating(message, _excel.FDSCodesFound, _fdsCodesCurrentlyRefreshing);
						_excel.StatusBar = message + Properties.Resources.CancelMsg;
						// The mode switches to Refresh before the queued requests are made, and
						// the requested results are removed from the cache. The pending counter is
						// then reset and auto-calculation is set from its previous state.
						_mode = Constants.UdfMode.Refresh;
						MakeQueuedRequestsAndRemoveFromCache();
						_fdsCodesCurrentlyRefreshing = 0;
						_excel.SetAutoCalcBasedOnPreviousState();
					}

					using (NewRefreshMetricTimer("Resolve all dependents", "resolveDependent"))
					{
						// Further passes run until no dependent ranges remain or the user cancels.
						ResolveDependents(false);
						if (_excel.CancelRequested)
						{
							return;
						}
					}

					using (NewRefreshMetricTimer("Store active results and resize arrays", "resizeArray"))
					{
						// Arrays are resized only when resizing is enabled for this refresh.
						if (_arrayResize)
						{
							ResizeArrays();
						}

						if (_excel.CancelRequested)
						{
							return;
						}
					}

					using (NewRefreshMetricTimer("Add/remove audit links and verify cache sheet exists", "auditLinkAndCache"))
					{
						// Old audit links and hyperlinks are removed before new ones are added.
						_excel.RemoveOldAuditAndHyperlinks();
						_excel.AddNewHyperlinks();
						if (_excel.CancelRequested)
						{
							return;
						}

						if (!LeoExcelApp.IsXmlCacheEnabled)
						{
							LeoExcelApp.MakeSureCacheSheetExists(_excel.ActiveWorkbook);
						}

						// FinishRefresh is sent only when every step has completed; early returns
						// skip it.
						fetcher.FinishRefresh("END");
					}

					_refreshMetricTracker?.SetPasses(_dependencyLevel);
					_refreshMetricTracker?.SetRefreshStatus(RefreshResult.RefreshStatus.succeeded);
				}
			}
			finally
			{
				// Reset on every exit, so later evaluations run in Standard mode, without recorded
				// addresses or a time snapshot, and with the NOW warning re-armed.
				_mode = Constants.UdfMode.Standard;
				_refreshesByAddress.Clear();
				NotifySideBarOfRefresh(false);
				_haveShownNowDerivedWarning = false;
				_timeSnapshot = null;
				_progMeter = null;
			}
		}

		private static void VolatileCodeWarning()
		{
			Log.Warn("Volatile code detected in " + _excel.ActiveWorkbook.FullName + " during =FDS refresh");
			RefreshLogs.LogUsage("VolatileCodeWarning");
			_progMeter?.AddWarning(Properties.Resources.VolatileCodeWarning);
		}

		/// <summary>
		/// Shows the warning at most once per refresh; the flag is reset in RefreshFdsImpl's
		/// finally.
		/// </summary>
		private static void ShowNowDerivedWarning()
		{
			if (_haveShownNowDerivedWarning)
			{
				return;
			}

			try
			{
				Log.Warn("NOW-derived input detected in " + _excel.ActiveWorkbook.FullName + " during =FDS refresh");
				RefreshLogs.LogUsage("NowDerivedWarning");
				_progMeter?.AddWarning(Properties.Resources.NowDerivedWarning);
			}
			finally
			{
				_haveShownNowDerivedWarning = true;
			}
		}

		private void NotifySideBarOfRefresh(bool start)
		{
			CoreOfficeIntegration.SubmitAction(CoiDirectorInternal, start ? "Sidebar.FdsCodeRecalc_StartNotification" : "Sidebar.FdsCodeRecalc_EndNotification", false, null);
		}

		/// <summary>
		/// Loads the cache if needed and runs the fetcher's health check unless it is disabled in
		/// the registry. Proceed (index 0) continues, and a ticked checkbox disables the check
		/// through the registry. Errors allow the refresh to proceed.
		/// </summary>
		private bool FqlRequestsCanProceed()
		{
			try
			{
				if (_cache.ActiveCache == null)
				{
					_cache.LoadActiveCache();
				}

				if (!_disableFqlHealthCheck && !_cache.ActiveCache.GetFetcher().FqlRequestsCanProceed())
				{
					RefreshLogs.LogUsage("LEO.IsFQLAliveCheck");
					string[] buttons = { Properties.Resources.Proceed, Properties.Resources.Cancel };
					CustomDialog dialog = CustomDialog.ShowDialogWithChkBox("BelreVo", Properties.Resources.FqlHealthWarnMsg, buttons, IconType.Warning, 1, 1, "Don't show this message again.");
					_disableFqlHealthCheck = dialog.IsCheckBoxChecked;
					return dialog.BtnClickResult == 0;
				}
			}
			catch (Exception ex)
			{
				Log.Error("Something went wrong when checking if FQL is alive.", ex);
			}
			return true;
		}

		/// <summary>
		/// Each pass increments _dependencyLevel, makes the queued requests, and recalculates
		/// dependent ranges. The warning appears only at exactly pass 20, and only cancellation or
		/// running out of dependents ends the loop.
		/// </summary>
		private void ResolveDependents(bool resizing)
		{
			while (_excel.DependentRangesExist())
			{
				_dependencyLevel++;
				using (NewRefreshMetricTimer($"Resolve pass {_dependencyLevel.ToString()} dependents", RefreshResult.GetRetrievePassMetricName(_dependencyLevel), true))
				{
					if (_excel.CancelRequested)
					{
						break;
					}

					// Equality, not a threshold, so the warning is added once when the 20th pass
					// starts.
					if (_dependencyLevel == 20)
					{
						MaxPassWarning();
					}

					string message = RefreshMessage(_fdsCodesCurrentlyRefreshing, _excel.FDSCodesFound, _dependencyLevel, resizing);
					_progMeter?.SetPass(message, _fdsCodesCurrentlyRefreshing);
					_excel.StatusBar = message + Properties.Resources.CancelMsg;
					MakeQueuedRequestsAndRemoveFromCache();
					_fdsCodesCurrentlyRefreshing = 0;
					_excel.Calculation = XlCalculation.xlCalculationManual;
					_excel.CalculateDependentRanges();
					_excel.SetAutoCalcBasedOnPreviousState();
				}
			}
		}

		/// <summary>
		/// Sends the queued requests and removes the requested queries' results from the active
		/// cache.
		/// </summary>
		private static void MakeQueuedRequestsAndRemoveFromCache()
		{
			IEnumerable<FdsFormula> requested = _cache.ActiveCache.GetFetcher().MakeQueuedRequests();
			_cache.ActiveCache.RemoveResults(requested);
		}

		private static void MaxPassWarning()
		{
			Log.Warn(_excel.ActiveWorkbook.FullName + " has exceeded the maximum number of recommended =FDS refresh passes");
			RefreshLogs.LogUsage("MaxPassWarning");
			_progMeter?.AddWarning(Properties.Resources.MaxPassWarning);
		}

		/// <summary>
		/// Repeats while resizes are pending. Each round rewrites formulas and then runs
		/// ResolveDependents, during which DetermineResizeNeed may record new resizes for the next
		/// round.
		/// </summary>
		private void ResizeArrays()
		{
			while (_resizableArrays.Count > 0)
			{
				if (_excel.CancelRequested)
				{
					return;
				}

				_excel.Calculation = XlCalculation.xlCalculationManual;
				_progMeter?.UpdateStatus(Properties.Resources.ResizingMsg);
				_excel.StatusBar = Properties.Resources.ResizingMsg + Properties.Resources.CancelMsg;
				// Switched off so that recalculation during the rewrite records no new resizes,
				// and switched back on after the round.
				_arrayResize = false;

				foreach (ArrayResizeData arrayData in _resizableArrays)
				{
					arrayData.ParentWs.Activate();
					// Formulas longer than 253 characters are skipped with a warning. OK continues
					// with the next array, and Abort stops all resizing.
					if (arrayData.Formula.Length > 253)
					{
						if (ShowResizeWarning(arrayData))
						{
							return;
						}
						continue;
					}

					try
					{
						// If clearing the old range fails, that array is skipped.
						arrayData.CallingRange.ClearContents();
					}
					catch
					{
						continue;
					}

					try
					{
						Range resizedRange = arrayData.CallingRange.Resize[arrayData.ResultRows, arrayData.ResultCols];
						// Overwrite protection applies when the target range has non-blank cells.
						// With "skip" remembered, the original is restored automatically.
						// Otherwise the dialog offers Overwrite (0, the checkbox turns protection
						// off), Skip (1, the checkbox skips later conflicts too) and Abort (2,
						// restore and stop).
						if (_resizeOverwriteProtection && (int)_excel.WorksheetFunction.CountBlank(resizedRange) != resizedRange.Count)
						{
							if (_skipResizeOverwrite)
							{
								arrayData.Restore();
								continue;
							}

							string[] buttons = { Properties.Resources.Overwrite, Properties.Resources.Skip, Properties.Resources.Abort };
							CustomDialog dialog = CustomDialog.ShowDialogWithChkBox("BelreVo",
								Properties.Resources.OverwriteWarning1 + resizedRange.GetFirstCellAddress() + Properties.Resources.Of + arrayData.ParentWs.Name
								+ Properties.Resources.OverwriteWarning2 + resizedRange.SafeGetAddress(includeWorkbook: false) + Properties.Resources.OverwriteWarning3,
								buttons, IconType.Warning, 0, 2, Properties.Resources.SameActionMsg);
							switch (dialog.BtnClickResult)
							{
								case 0:
									if (dialog.IsCheckBoxChecked)
									{
										_resizeOverwriteProtection = false;
									}
									break;
								case 1:
									if (dialog.IsCheckBoxChecked)
									{
										_skipResizeOverwrite = true;
									}
									arrayData.Restore();
									continue;
								case 2:
									arrayData.Restore();
									return;
							}
						}

						// A single cell gets a normal formula and larger ranges get an array
						// formula. A formula that reads back differently is logged.
						if (resizedRange.Count == 1)
						{
							resizedRange.Formula = arrayData.Formula;
						}
						else
						{
							resizedRange.FormulaArray = arrayData.Formula;
							if (!arrayData.Formula.Equals(resizedRange.FormulaArray as string, StringComparison.OrdinalIgnoreCase))
							{
								Log.Error(arrayData.StartingAddress + " Formula is being modified incorrectly while resizing");
								RefreshLogs.LogUsage("Formula is being modified incorrectly while resizing");
							}
						}
					}
					catch
					{
						// Any failure while resizing restores the original and shows the warning,
						// whose Abort stops all resizing.
						arrayData.Restore();
						if (ShowResizeWarning(arrayData))
						{
							return;
						}
					}
				}

				_arrayResize = true;
				_excel.SetAutoCalcBasedOnPreviousState();
				_resizableArrays.Clear();
				ResolveDependents(true);
			}
		}

		/// <summary>
		/// Returns true when the user picks Abort, index 1.
		/// </summary>
		private static bool ShowResizeWarning(ArrayResizeData originalArrayData)
		{
			string[] buttons = { Properties.Resources.OK, Properties.Resources.Abort };
			return 1 == CustomDialog.ShowDialog("BelreVo",
				Properties.Resources.ResizeWarning1 + originalArrayData.CallingRange.SafeGetAddress(includeWorkbook: false) + Properties.Resources.Of
				+ originalArrayData.ParentWs.Name + Properties.Resources.ResizeWarning2,
				buttons);
		}

		/// <summary>
		/// Builds the progress text. Items are clamped to the total, and 0 items gives the
		/// recalculating message. Example: 1500 of 1200 is shown as "1,200" of "1,200" with the
		/// {0:#,#} format, which uses the current culture's grouping separator.
		/// </summary>
		private static string RefreshMessage(int items, int totalItems, int dLevel, bool resize)
		{
			string prefix = resize ? Properties.Resources.ResizingMsg + ": " : string.Empty;
			if (items == 0)
			{
				return prefix + Properties.Resources.RecalculatingMsg;
			}

			if (items > totalItems)
			{
				items = totalItems;
			}

			return prefix + Properties.Resources.Pass + dLevel.ToString() + ": " + Properties.Resources.Refreshing
				+ string.Format("{0:#,#}", items) + Properties.Resources.Of + string.Format("{0:#,#}", totalItems) + Properties.Resources.RefreshMsg;
		}

		private static void LogFdsRefreshUsage(bool refreshSelection)
		{
			var usage = new Dictionary<string, string>();
			usage["APP"] = "Microsoft Excel";
			usage["ActionID"] = refreshSelection ? "FDSLEO.RefreshSelection" : "FDSLEO.RefreshAll";
			usage["COIComponent"] = "LEOCoiHook.CoiHandler";
			Log.Usage("CoiEvent", usage);
		}

		/// <summary>
		/// Queues removal of the implicit intersection operator from =FDS formulas. Array formulas
		/// and formulas containing an excluded name are left alone. Returns false only for a null
		/// range.
		/// </summary>
		private bool CheckImplicitIntersectionOperator(DelayedAction delayedAction, Range range, List<string> excludedFormulas)
		{
			try
			{
				if (!_excel.IsDynamicArrayAware)
				{
					return true;
				}

				if (range == null)
				{
					return false;
				}

				if (range.SafeHasArray())
				{
					return true;
				}

				// Reads the dynamic-array form of the formula. Example: "=@FDS(A1,B1)" is queued
				// to become "=FDS(A1,B1)"; every "@FDS" in the text is replaced.
				string formula = range.RetrieveRangeFormula(FormulaProperty.Formula2).Value.ToString();
				if (!excludedFormulas.Any(excludedFormula => formula.Contains(excludedFormula)) && formula.Contains("@FDS"))
				{
					delayedAction.QueueAction(() => range.AssignRangeFormula(new RangeFormula(formula.Replace("@FDS", "FDS"), FormulaProperty.Formula2)));
				}
			}
			catch (Exception ex)
			{
				Log.Error("Error while trying to check or remove implicit intersection operator.", ex);
			}
			return true;
		}

		/// <summary>
		/// The timer logs the message and, on dispose, adds the elapsed time to the tracker under
		/// the given field if one is present.
		/// </summary>
		private LoggingTimerWithAction NewRefreshMetricTimer(string atlasLogMessage, string metricFieldName, bool isPass = false)
		{
			return new LoggingTimerWithAction(atlasLogMessage, timing => _refreshMetricTracker?.AddTiming(metricFieldName, timing, isPass));
		}
		#endregion

		#region Nested Types

		/// <summary>
		/// Immutable pair of a cell address and a query key, stored per address in
		/// _refreshesByAddress.
		/// </summary>
		private class RefreshRequest
		{
			public readonly string Address = "";
			public readonly string FdsQuery = "";

			public RefreshRequest(string address, string query)
			{
				Address = address;
				FdsQuery = query;
			}
		}

		/// <summary>
		/// Chooses how ProcessUdf shapes results: fitted to the caller range or returned at their
		/// natural size.
		/// </summary>
		private enum ArrayOutputMode
		{
			NonDynamicArray = 0,
			DynamicArray = 1,
		}

		/// <summary>
		/// Values 0 and 3 match the registry override values that GetFetcherType maps to Vms and
		/// Streaming.
		/// </summary>
		private enum FetcherType
		{
			Vms = 0,
			Fonix = 1,
			Shadow = 2,
			Streaming = 3,
		}

		private enum FileTransferActions
		{
			Upload = 0,
			Download = 1,
		}

		public delegate bool RemoveCacheAction();
		#endregion
	}
}
