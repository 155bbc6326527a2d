/*
 * Implements IDialogServices with members that never show anything: each one, after its
 * Contract.Requires preconditions, throws NotImplementedException. Any caller that reaches a
 * dialog through this implementation gets that exception instead of a result, so code using it
 * must stay off those paths. Contract.Requires is conditional on the CONTRACTS_FULL symbol, so in
 * builds without it the precondition calls are dropped and only the throw remains. Out and ref
 * parameters are never assigned, because every body ends in a throw.
 */
using System;
using System.Diagnostics.Contracts;
using System.Windows;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Application.BatchingDialog;
using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.EaTransformation;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;
using BelreVo.Platform.Application.ICS.Printing;
using BelreVo.Platform.Application.ICS.Service;
using FileType = BelreVo.Platform.Application.ICS.General.FileChooser.FileType;

namespace BelreVo.Platform.Application.ICS.Application.BatchJobApplication {
	/// <summary>
	/// Holds no fields, so any instance behaves the same as any other.
	/// </summary>
	class BatchJobDialogServices : IDialogServices {
		/// <summary>
		/// Has no precondition; the exception is the only outcome for every file type.
		/// </summary>
		public IFileDialogResponse LaunchOpenDialog(BelreVo.Platform.Application.ICS.General.FileType fileType) {
			throw new NotImplementedException();
		}

		/// <summary>
		/// Only docInfo is checked; fileType is passed through unchecked to the throw.
		/// </summary>
		public IFileDialogResponse LaunchSaveAsDialog(BelreVo.Platform.Application.ICS.General.FileType fileType, BelreVo.Platform.Application.ICS.Model.Documents.DocumentInfo docInfo) {
			Contract.Requires(docInfo != null);
			throw new NotImplementedException();
		}

		public IFileDialogResponse LaunchRenameDialog(BelreVo.Platform.Application.ICS.General.FileType fileType, BelreVo.Platform.Application.ICS.Model.Documents.DocumentInfo docInfo) {
			Contract.Requires(docInfo != null);
			throw new NotImplementedException();
		}

		/// <summary>
		/// Requires a non-null adapter before throwing; no RunSeriesLookupResponse is ever
		/// produced.
		/// </summary>
		public RunSeriesLookupResponse LaunchSeriesLookUpDialog(ICS_Adapter adapter) {
			Contract.Requires(adapter != null);
			throw new NotImplementedException();
		}

		public void LaunchFileManager() {
			throw new NotImplementedException();
		}

		/// <summary>
		/// The out options parameter is never set, since the body throws before it could return.
		/// </summary>
		public bool LaunchReloadTemplateDialog(FilePathInfo guiPath, out BelreVo.Platform.Application.ICS.Model.Documents.OpenDocumentOptions options) {
			Contract.Requires(true);
			throw new NotImplementedException();
		}

		/// <summary>
		/// Only error must be non-null; path and errorMessage, which defaults to null, are not
		/// checked.
		/// </summary>
		public void LaunchDocumentErrorHandlingDialog(FilePathInfo path, Exception error, string errorMessage = null) {
			Contract.Requires(true);
			Contract.Requires(error != null);
			throw new NotImplementedException();
		}

		public bool LaunchPromptToDeleteDialog(FilePathInfo guiPath, out bool stopPrompt) {
			Contract.Requires(true);
			throw new NotImplementedException();
		}

		public PrintJobInfo LaunchPrintDialog() {
			throw new NotImplementedException();
		}

		/// <summary>
		/// This overload requires non-null batch options; the parameterless overload above has no
		/// precondition.
		/// </summary>
		public PrintJobInfo LaunchPrintDialog(BatchOptions batchInfo) {
			Contract.Requires(batchInfo != null);
			throw new NotImplementedException();
		}

		public string OpenFolderBrowserDialog(string initPath) {
			Contract.Requires(initPath != null);
			throw new NotImplementedException();
		}

		/// <summary>
		/// The message must contain a non-whitespace character; the button and image values are not
		/// checked.
		/// </summary>
		public MessageBoxResult LaunchMessageBox(string message, MessageBoxButton button, MessageBoxImage image) {
			Contract.Requires(!string.IsNullOrWhiteSpace(message));
			throw new NotImplementedException();
		}

		public void LaunchInformationDialog(string message) {
			Contract.Requires(!string.IsNullOrWhiteSpace(message));
			throw new NotImplementedException();
		}

		/// <summary>
		/// Rejects only null, so empty strings pass here, unlike LaunchInformationDialog, which
		/// requires non-whitespace text.
		/// </summary>
		public void LaunchSuppressibleInformationDialog(string message, string dialogId) {
			Contract.Requires(message != null);
			Contract.Requires(dialogId != null);
			throw new NotImplementedException();
		}

		public BelreVo.Platform.Application.ICS.Batching.FontInfo LaunchFontDialog(BelreVo.Platform.Application.ICS.Batching.FontInfo selectedFont) {
			Contract.Requires(selectedFont != null);
			throw new NotImplementedException();
		}

		public BatchingDialogViewModel LaunchBatchOptionsDialog(BelreVo.Platform.Application.ICS.Model.Documents.ChartlistDocument document) {
			Contract.Requires(document != null);
			throw new NotImplementedException();
		}

		/// <summary>
		/// Both the chart and the active chartlist document must be non-null.
		/// </summary>
		public BatchingDialog.BatchingDialogViewModel LaunchBatchJobDialog(ChartProxy chart, BelreVo.Platform.Application.ICS.Model.Documents.ChartlistDocument activeChartlistDocument) {
			Contract.Requires(chart != null);
			Contract.Requires(activeChartlistDocument != null);
			throw new NotImplementedException();
		}

		public void LaunchEditSeriesChartTypeOptions(SeriesProxy series) {
			Contract.Requires(series != null);
			throw new NotImplementedException();
		}

		public void LaunchEditPlotChartTypeOptions(PlotProxy plot) {
			Contract.Requires(null != plot);
			throw new NotImplementedException();
		}

		public void LaunchEditChartTypeOptions(ChartProxy chart) {
			Contract.Requires(null != chart);
			throw new NotImplementedException();
		}

		/// <summary>
		/// These three Defaults methods share one rule: the collection, the key and the target
		/// proxy must all be non-null.
		/// </summary>
		public void LaunchEditSpecificPlotsSeriesChartTypeOptionsDefaults(ChartTypeDefinitionCollection chartTypeDefCollection, string key, PlotProxy plot) {
			Contract.Requires(null != chartTypeDefCollection);
			Contract.Requires(null != key);
			Contract.Requires(null != plot);
			throw new NotImplementedException();
		}
		public void LaunchEditPlotChartTypeOptionsDefaults(ChartTypeDefinitionCollection chartTypeDefCollection, string key, ChartProxy chart) {
			Contract.Requires(null != chartTypeDefCollection);
			Contract.Requires(null != key);
			Contract.Requires(null != chart);
			throw new NotImplementedException();
		}

		public void LaunchEditSeriesChartTypeOptionsDefaults(ChartTypeDefinitionCollection chartTypeDefCollection, string key, ChartProxy chart) {
			Contract.Requires(null != chartTypeDefCollection);
			Contract.Requires(null != key);
			Contract.Requires(null != chart);
			throw new NotImplementedException();
		}

		/// <summary>
		/// The ref colour is neither read nor changed before the throw.
		/// </summary>
		public bool LaunchColorPicker(ref System.Windows.Media.Color outColor) {
			throw new NotImplementedException();
		}

		public string LaunchFileChooser(System.Collections.Generic.IEnumerable<BelreVo.Platform.Application.ICS.General.FileChooser.FileType> fileTypes, BelreVo.Platform.Application.ICS.General.FileChooser.DialogType dialogType) {
			Contract.Requires(null != fileTypes);
			throw new NotImplementedException();
		}

		/// <summary>
		/// Neither the file nor the file types are checked before the throw.
		/// </summary>
		public bool WriteFileToLocalDisk(string file, System.Collections.Generic.IEnumerable<FileType> fileTypes) {
			throw new NotImplementedException();
		}

		/// <summary>
		/// Title, label and size must be non-null; the ref size is never updated.
		/// </summary>
		public bool LaunchSizeSelectorDialog(string title, string label, ref PhysicalSize size) {
			Contract.Requires(null != title);
			Contract.Requires(null != label);
			Contract.Requires(size != null);

			throw new NotImplementedException();
		}

		public bool LaunchShellDialog(BaseDialogViewModel dataContext) {
			Contract.Requires(dataContext != null);
			throw new NotImplementedException();
		}

		/// <summary>
		/// Written on one line and has no precondition on chartProxy.
		/// </summary>
		public void LaunchEditDrawingToolTypeOptions(ChartProxy chartProxy) { throw new NotImplementedException(); }

		/// <summary>
		/// Only drawingSeries is required; chartProxy may be null.
		/// </summary>
		public bool LaunchEditDrawingToolInstanceOptions(DrawingSeriesProxy drawingSeries, ChartProxy chartProxy) {
			Contract.Requires(drawingSeries != null);
			throw new NotImplementedException();
		}

		/// <summary>
		/// Both the transformation and its JSON dialog object must be non-null.
		/// </summary>
		public EaTransformationDialogResponse LaunchTransformationsDialog(RightClickTransformation transformation, EaTransformationDialogJsonObject transformationDialogJsonObject) {
			Contract.Requires(transformation != null);
			Contract.Requires(transformationDialogJsonObject != null);
			throw new NotImplementedException();
		}

		/// <summary>
		/// Only seriesFql is required; ticker may be null.
		/// </summary>
		public void LaunchEconInfoDialog(string seriesFql, string ticker) {
			Contract.Requires(seriesFql != null);
			throw new NotImplementedException();
		}
	}
}
