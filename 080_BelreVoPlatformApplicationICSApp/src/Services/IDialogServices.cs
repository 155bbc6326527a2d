/*
 * Declares the application's dialogs: file open, save-as and rename, prompts, message boxes, print
 * and batch options, font, color and size pickers, and chart-type option editors. Each returns the
 * dialog's answer, where it has one, as its result or through out and ref parameters. None of them
 * returns a task.
 */
namespace BelreVo.Platform.Application.ICS.Application.Services
{
    using BelreVo.Platform.Application.ICS.Application.BatchingDialog;
    using BelreVo.Platform.Application.ICS.Application.Dialogs;
    using BelreVo.Platform.Application.ICS.Batching;
    using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.IO;
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using BelreVo.Platform.Application.ICS.Model.EaTransformation;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Printing;
    using BelreVo.Platform.Application.ICS.Service;
    using System.Collections.Generic;
    using System.Windows;
    using System;
    using BelreVo.Platform.Application.ICS.Core;

    /// <summary>
    /// The members of DialogServices that its callers use through the service; DialogServices implements it.
    /// </summary>
    public interface IDialogServices
    {
        IFileDialogResponse LaunchOpenDialog(FileType fileType);
        void LaunchEconInfoDialog(string seriesFql, string ticker);
        EaTransformationDialogResponse LaunchTransformationsDialog(RightClickTransformation transformation, EaTransformationDialogJsonObject blob);
        RunSeriesLookupResponse LaunchSeriesLookUpDialog(ICS_Adapter adapter);
        IFileDialogResponse LaunchSaveAsDialog(FileType fileType, DocumentInfo docInfo);
        IFileDialogResponse LaunchRenameDialog(FileType fileType, DocumentInfo docInfo);
        void LaunchFileManager();
        /// <summary>
        /// The bool result and the out options are separate answers, and options is assigned on
        /// every normal return, as C# requires of out parameters.
        /// </summary>
        bool LaunchReloadTemplateDialog(FilePathInfo guiPath, out OpenDocumentOptions options);
        void LaunchDocumentErrorHandlingDialog(FilePathInfo path, Exception error, string errorMessage = null);
        /// <summary>
        /// stopPrompt is a second answer beside the bool result, so one call yields both.
        /// </summary>
        bool LaunchPromptToDeleteDialog(FilePathInfo guiPath, out bool stopPrompt);
        /// <summary>
        /// The two overloads differ only in whether BatchOptions are passed; both return a
        /// PrintJobInfo.
        /// </summary>
        PrintJobInfo LaunchPrintDialog();
        PrintJobInfo LaunchPrintDialog(BatchOptions batchInfo);
        string OpenFolderBrowserDialog(string initPath);
        /// <summary>
        /// Takes the standard WPF button and image choices and returns the MessageBoxResult that
        /// was chosen.
        /// </summary>
        MessageBoxResult LaunchMessageBox(string message, MessageBoxButton button, MessageBoxImage image);
        void LaunchInformationDialog(string message);
        /// <summary>
        /// Unlike LaunchInformationDialog, this takes a dialogId as well as the message.
        /// </summary>
        void LaunchSuppressibleInformationDialog(string message, string dialogId);
        FontInfo LaunchFontDialog(FontInfo selectedFont);
        /// <summary>
        /// Both batching launchers hand back the dialog's view model rather than a plain value, so
        /// callers read what they need from its properties.
        /// </summary>
        BatchingDialogViewModel LaunchBatchOptionsDialog(ChartlistDocument document);
        BatchingDialogViewModel LaunchBatchJobDialog(ChartProxy chart, ChartlistDocument activeChartlistDocument);
        void LaunchEditSeriesChartTypeOptions(SeriesProxy series);
        void LaunchEditPlotChartTypeOptions(PlotProxy plot);
        void LaunchEditChartTypeOptions(ChartProxy chart);
        /// <summary>
        /// The three Defaults launchers take a ChartTypeDefinitionCollection and a string key
        /// alongside the proxy.
        /// </summary>
        void LaunchEditSpecificPlotsSeriesChartTypeOptionsDefaults(             ChartTypeDefinitionCollection chartTypeDefCollection,             string key,             PlotProxy plot);
        void LaunchEditPlotChartTypeOptionsDefaults(             ChartTypeDefinitionCollection chartTypeDefCollection,             string key,             ChartProxy chart);
        void LaunchEditSeriesChartTypeOptionsDefaults(             ChartTypeDefinitionCollection chartTypeDefCollection,             string key,             ChartProxy chart);
        /// <summary>
        /// outColor is passed by ref, so the caller's current color goes in and the method may
        /// write a new one back, with a bool result beside it.
        /// </summary>
        bool LaunchColorPicker(ref System.Windows.Media.Color outColor);
        string LaunchFileChooser(IEnumerable<FileChooser.FileType> fileTypes, FileChooser.DialogType dialogType);
        /// <summary>
        /// size works the same way as outColor: it is passed in and may be written back.
        /// </summary>
        bool LaunchSizeSelectorDialog(string title, string label, ref PhysicalSize size);
        /// <summary>
        /// Takes any BaseDialogViewModel as the data context, so this one launcher serves every
        /// dialog whose view model derives from it.
        /// </summary>
        bool LaunchShellDialog(BaseDialogViewModel dataContext);
        bool LaunchEditDrawingToolInstanceOptions(DrawingSeriesProxy drawingSeries, ChartProxy chartProxy);
    }
}
