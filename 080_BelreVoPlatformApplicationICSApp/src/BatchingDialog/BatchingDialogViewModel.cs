/*
 * Backs the dialog that prints or exports charts in a batch, either for the single open chart or
 * for a chosen chart list, and also the variant that edits a chart list's stored batch options.
 * Two factories pick the mode and the starting documents, and the constructor wires observable
 * properties for header, footer, title and mode flags. A style widget holds the other batch
 * options and a file selection widget holds the export target. Changes in this view model or
 * either widget re-run SetCurrentError, which gates OK, and recompute whether the "set as default"
 * option is shown. On OK the dialog either collects print settings through a print dialog or
 * confirms overwriting an existing export file. Callers then read results through GetPrintInfo,
 * GetExportInfo, GetCurrentBatchOptions and GenerateBatchPreferences.
 */
namespace BelreVo.Platform.Application.ICS.Application.BatchingDialog
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Text;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Input;
    using BelreVo.Platform.Application.ICS.Application.Controls;
    using BelreVo.Platform.Application.ICS.Application.Dialogs;
    using BelreVo.Platform.Application.ICS.Application.FileSelectionWidget;
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars;
    using BelreVo.Platform.Application.ICS.Batching;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Exporting;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.IO;
    using BelreVo.Platform.Application.ICS.Linq;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Batching;
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using BelreVo.Platform.Application.ICS.Printing;
    using BelreVo.Platform.Application.ICS.Service;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using System.Windows.Media;
    using BatchingStyleWidget;
    using GalaSoft.MvvmLight;
    using GalaSoft.MvvmLight.Command;

    /// <summary>
    /// IDataErrorInfo is served by an InputValidator in which only the ChartlistFileName field is
    /// registered, so bindings get per-field text for that field, while CurrentError carries the
    /// combined message that enables or disables OK.
    /// </summary>
    public class BatchingDialogViewModel : BaseDialogViewModel, IDataErrorInfo
    {
        public IEnumerable<BatchingHeaderFooterOptions> HeaderOptions
        {
            get
            {
                // Enumerates every enum value on each read and keeps those the AvailableForHeader
                // extension accepts, so the header slots only offer header-capable options;
                // FooterOptions does the same with AvailableForFooter.
                return Enum
                    .GetValues(typeof(BatchingHeaderFooterOptions))
                    .Cast<BatchingHeaderFooterOptions>()
                    .Where(opt => opt.AvailableForHeader());
            }
        }

        public IEnumerable<BatchingHeaderFooterOptions> FooterOptions
        {
            get
            {
                return Enum
                    .GetValues(typeof(BatchingHeaderFooterOptions))
                    .Cast<BatchingHeaderFooterOptions>()
                    .Where(opt => opt.AvailableForFooter());
            }
        }

        public ExportFileSelectionWidgetViewModel FileSelectorVM
        {
            get
            {
                return this._fileSelectorVM;
            }
        }

        public BatchingStyleWidgetViewModel BatchingStyleVM
        {
            get
            {
                return this._batchingStyleVM;
            }
        }

        public BatchingHeaderFooterOptions LeftFooter
        {
            get
            {
                return _leftFooter.Value;
            }

            set
            {
                _leftFooter.Value = value;
            }
        }

        public BatchingHeaderFooterOptions RightFooter
        {
            get
            {
                return _rightFooter.Value;
            }

            set
            {
                _rightFooter.Value = value;
            }
        }

        public BatchingHeaderFooterOptions CenterFooter
        {
            get
            {
                return _centerFooter.Value;
            }

            set
            {
                _centerFooter.Value = value;
            }
        }

        public BatchingHeaderFooterOptions LeftHeader
        {
            get
            {
                return _leftHeader.Value;
            }

            set
            {
                this._leftHeader.Value = value;
            }
        }

        public BatchingHeaderFooterOptions RightHeader
        {
            get
            {
                return _rightHeader.Value;
            }

            set
            {
                _rightHeader.Value = value;
            }
        }

        public BatchingHeaderFooterOptions CenterHeader
        {
            get
            {
                return _centerHeader.Value;
            }

            set
            {
                _centerHeader.Value = value;
            }
        }

        public bool IsPrintMode
        {
            get
            {
                return _isPrintMode.Value;
            }

            set
            {
                _isPrintMode.Value = value;
            }
        }

        public bool IsChartlistMode
        {
            get
            {
                return _isChartlistMode.Value;
            }

            set
            {
                _isChartlistMode.Value = value;
            }
        }

        /// <summary>
        /// Computed from the selected document's GUI file path and registered to recompute when
        /// CurrentChartlistDocument or IsChartlistMode changes, so toggling mode switches the shown
        /// name between the chart list and the single-chart wrapper.
        /// </summary>
        public FilePathInfo ChartlistFileName
        {
            get
            {
                return _chartlistFileNameFile.Value;
            }
        }

        public string LeftTitle
        {
            get
            {
                return _leftTitle.Value;
            }

            set
            {
                _leftTitle.Value = value;
            }
        }

        public string RightTitle
        {
            get
            {
                return _rightTitle.Value;
            }

            set
            {
                _rightTitle.Value = value;
            }
        }

        public string CenterTitle
        {
            get
            {
                return _centerTitle.Value;
            }

            set
            {
                _centerTitle.Value = value;
            }
        }

        /// <summary>
        /// The chart list picked by browsing; assigning it fires
        /// OnCurrentChartlistDocumentValueChanged, which reloads batch options and the export file
        /// selector from the new document.
        /// </summary>
        private ChartlistDocument CurrentChartlistDocument
        {
            get
            {
                return _currentChartlistDocument.Value;
            }

            set
            {
                _currentChartlistDocument.Value = value;
            }
        }

        /// <summary>
        /// Fixed at construction: the single-chart adapter in batching mode or
        /// ChartlistDocument.Empty in batch-options mode; it is the selected document whenever
        /// IsChartlistMode is false.
        /// </summary>
        private ChartlistDocument CurrentChartWrapper { get; set; }

        public BatchingDialogMode DialogMode
        {
            get
            {
                return this._dialogMode;
            }
        }

        /// <summary>
        /// Provides the error message for the current input state, if any.
        /// </summary>
        public string CurrentError
        {
            get
            {
                return _currentError.Value;
            }

            private set
            {
                _currentError.Value = value;
            }
        }

        /// <summary>
        /// Computed from IsPrintMode and the dialog mode: a file is required for export, and also
        /// for print in batch-options mode; only printing in batching mode drops the requirement.
        /// </summary>
        public bool IsExportFileSelectionRequired
        {
            get
            {
                return _isExportFileSelectionRequired.Value;
            }
        }

        /// <summary>
        /// Set once in the constructor from the dialog mode.
        /// </summary>
        public string OutputHeaderText { get; set; }

        public ICommand BrowseChartlistCommand
        {
            get
            {
                return _browseChartlistCommand;
            }
        }

        public ICommand ClearAllHeadersFootersCommand
        {
            get
            {
                return _clearAllHeadersFootersCommand;
            }
        }

        public ICommand ChooseFontCommand
        {
            get
            {
                return _chooseFontCommand;
            }
        }

        /// <summary>
        /// Writes the current header, footer and title onto the options returned by the style
        /// widget before handing them back, so readers get style settings and heading settings
        /// together.
        /// </summary>
        private BatchOptions BatchOptions
        {
            get
            {
                var batchOptions = this.BatchingStyleVM.BatchOptions;
                batchOptions.PageHeader = this.Header;
                batchOptions.PageFooter = this.Footer;
                batchOptions.PageTitle = this.PageTitle;
                return batchOptions;
            }

            set
            {
                // Splits incoming options: style settings go to the widget, while header, footer
                // and title are unpacked into this view model's own bound properties; Footer is
                // assigned after Header, so the footer's font is the one kept in the shared
                // header/footer font field.
                if (null == value)
                {
                    throw new ArgumentNullException("value");
                }

                this.BatchingStyleVM.BatchOptions = value;
                this.Header = value.PageHeader;
                this.Footer = value.PageFooter;
                this.PageTitle = value.PageTitle;
            }
        }

        public BatchOptions GetCurrentBatchOptions()
        {
            return BatchOptions;
        }

        public ExportOptions GetCurrentExportOptions()
        {
            return this.FileSelectorVM.GetCurrentExportOptions();
        }

        public ChartlistDocument GetSelectedChartlistDocument()
        {
            // Chart list mode uses the browsed chart list; otherwise the construction-time wrapper
            // is used, which is ChartlistDocument.Empty in batch-options mode.
            return IsChartlistMode ? CurrentChartlistDocument : CurrentChartWrapper;
        }

        private IEnumerable<FilePathInfo> GetCurrentChartFilePaths()
        {
            return ChartlistDocument.ExtractChartFilePathsInOrder(GetSelectedChartlistDocument());
        }

        private FilePathInfo GetCurrentChartlistFilePath()
        {
            return GetSelectedChartlistDocument().DocumentInfo.GuiFilePathInfo;
        }

        public ExportJobInfo GetExportInfo()
        {
            // Page setup for export is fixed to North America Letter; paths and export options are
            // read at call time from the selected document and the file selector.
            return new ExportJobInfo(GetCurrentBatchOptions(), PageSetupInfo.NorthAmericaLetter)
            {
                ExportOptions = GetCurrentExportOptions(),
                ChartGuiFilePaths = GetCurrentChartFilePaths(),
                ChartlistGuiFilePath = GetCurrentChartlistFilePath()
            };
        }

        /// <summary>
        /// Stays null until PrintModeAdvance succeeds during OK, so GetPrintInfo returns null
        /// before that and after an export.
        /// </summary>
        private PrintJobInfo PrintInfo { get; set; }

        public PrintJobInfo GetPrintInfo()
        {
            return PrintInfo;
        }

        /// <summary>
        /// Builds a new HeadingInfo on every read from the three title strings and the title font;
        /// the setter unpacks one back and requires a non-null value.
        /// </summary>
        private HeadingInfo PageTitle
        {
            get
            {
                return new HeadingInfo
                {
                    Center = CenterTitle,
                    Left = LeftTitle,
                    Right = RightTitle,
                    FontInfo = _titleFontInfo
                };
            }

            set
            {
                CenterTitle = value.Center;
                LeftTitle = value.Left;
                RightTitle = value.Right;
                _titleFontInfo = value.FontInfo;
            }
        }

        private HeadingInfo Header
        {
            // Header slots are edited as enum values but stored in BatchOptions as strings: the
            // getter converts with GetBatchedString and the setter converts back with
            // StringToHeaderFooterOpt.
            get
            {
                return new HeadingInfo
                {
                    Center = CenterHeader.GetBatchedString(),
                    Left = LeftHeader.GetBatchedString(),
                    Right = RightHeader.GetBatchedString(),
                    FontInfo = _headerFooterFontInfo
                };
            }

            set
            {
                CenterHeader = value.Center.StringToHeaderFooterOpt();
                LeftHeader = value.Left.StringToHeaderFooterOpt();
                RightHeader = value.Right.StringToHeaderFooterOpt();
                // Header and footer share one font field, so setting either one replaces the font
                // used by both.
                _headerFooterFontInfo = value.FontInfo;
            }
        }

        private HeadingInfo Footer
        {
            get
            {
                return new HeadingInfo
                {
                    Center = CenterFooter.GetBatchedString(),
                    Left = LeftFooter.GetBatchedString(),
                    Right = RightFooter.GetBatchedString(),
                    FontInfo = _headerFooterFontInfo
                };
            }

            set
            {
                CenterFooter = value.Center.StringToHeaderFooterOpt();
                LeftFooter = value.Left.StringToHeaderFooterOpt();
                RightFooter = value.Right.StringToHeaderFooterOpt();
                _headerFooterFontInfo = value.FontInfo;
            }
        }

        public bool ShouldSetSelectedBatchPreferencesAsDefault
        {
            get
            {
                return _shouldSetSelectedBatchPreferencesAsDefault.Value;
            }

            set
            {
                _shouldSetSelectedBatchPreferencesAsDefault.Value = value;
            }
        }

        /// <summary>
        /// Computed by ComputeShouldSetSelectedBatchPreferencesAsDefaultVisibilityProperty and
        /// refreshed only by explicit Recompute calls.
        /// </summary>
        public Visibility ShouldSetSelectedBatchPreferencesAsDefaultVisibility
        {
            get
            {
                return _shouldSetSelectedBatchPreferencesAsDefaultVisibility.Value;
            }
        }

        /// <summary>
        /// Opens the options editor for a chart list: BatchOptions mode turns chart list mode on
        /// and uses ChartlistDocument.Empty as the wrapper; the initializer runs after the
        /// constructor, so its Height of 600 overrides the constructor's 728.
        /// </summary>
        public static BatchingDialogViewModel CreateBatchOptionsDialog(IServiceProvider services, ChartlistDocument chartlist)
        {
            if (chartlist == null)
            {
                throw new ArgumentNullException("chartlist");
            }

            var model = new BatchingDialogViewModel(services, BatchingDialogMode.BatchOptions, ChartlistDocument.Empty, chartlist)
            {
                Title = "Chart List Batch Options",
                Height = 600,
                IsPrintMode = false
            };
            return model;
        }

        public static BatchingDialogViewModel CreateBatchingDialog(
            IServiceProvider services,
            ChartProxy currentChart, 
            ChartlistDocument currentChartlist)
        {
            if (currentChart == null)
            {
                throw new ArgumentNullException("currentChart");
            }

            if (currentChartlist == null)
            {
                throw new ArgumentNullException("currentChartlist");
            }

            // A chart without identifier state contributes an empty identifier list.
            var idInfo = (null == currentChart.PrimaryIdentifiersState) ? Enumerable.Empty<string>() : currentChart.PrimaryIdentifiersState.Identifiers;
            // Sort the enabled ids to the top
            idInfo = idInfo.Partition(tick => currentChart.PrimaryIdentifiersState.ActiveIdentifiers.Contains(tick));
            // Saved batch preferences are read from application state and seed the single-chart
            // options.
            var preferences = new ControllerStateWrapper(services.GetServiceOrThrow<State>(), services.GetServiceOrThrow<IStaticResourceManager>()).BatchPreferences;
            var currentChartDocument = BatchJobApplication.ActiveChartDocumentChartlistAdapter.Create(currentChart.DocumentInfo.GuiFilePathInfo);
            // The saved options are applied to this chart with tickers replaced by its own
            // identifiers, active ones first.
            currentChartDocument.BatchOptions = preferences.BatchOptions.With(tickers: idInfo);
            currentChartDocument.ExportOptions = preferences.ExportOptions;

            // Batchinig mode makes the constructor start in single-chart mode with the given chart
            // list held for a later switch; print mode follows the saved default job type.
            return new BatchingDialogViewModel(services, BatchingDialogMode.Batchinig, currentChartDocument, currentChartlist)
            {
                Title = TopToolbarStringResources.Batch,
                IsPrintMode = (preferences.DefaultJobType == BatchJobType.Print)
            };
        }

        /// <summary>
        /// Both fonts start as Times New Roman and are replaced when BatchOptions is assigned or a
        /// font is chosen.
        /// </summary>
        private FontInfo _titleFontInfo = new FontInfo(new FontFamily("Times New Roman"));
        private FontInfo _headerFooterFontInfo = new FontInfo(new FontFamily("Times New Roman"));

        /// <summary>
        /// Chart counts per chart list path, each stored with the file's last write time so a
        /// changed file is counted again while an unchanged one is not.
        /// </summary>
        private readonly IDictionary<FilePathInfo, ChartlistCacheData> _chartlistChartCounts =
            new Dictionary<FilePathInfo, ChartlistCacheData>();
        private readonly InputValidator _inputValidator = new InputValidator();

        private BatchingDialogViewModel(IServiceProvider services, BatchingDialogMode mode, ChartlistDocument currentChartWrapper, ChartlistDocument currentChartlist)
            : base(services)
        {
            if (currentChartWrapper == null)
            {
                throw new ArgumentNullException("currentChartWrapper");
            }

            if (currentChartlist == null)
            {
                throw new ArgumentNullException("currentChartlist");
            }

            // Default size; a factory's object initializer can override these after the
            // constructor returns.
            Height = 728;
            Width = 750;

            _dialogMode = mode;
            // Only BatchOptions mode starts in chart list mode, and print mode starts as the
            // opposite: on in batching mode, off in batch-options mode.
            var isChartlistMode = (BatchingDialogMode.BatchOptions == mode);
            _isPrintMode = base.CreateProperty(IsPrintModePropertyName, !isChartlistMode);
            _isChartlistMode = base.CreateProperty(IsChartlistModePropertyName, isChartlistMode);
            _rightTitle = base.CreateProperty(RightTitlePropertyName, string.Empty);
            _leftTitle = base.CreateProperty(LeftTitlePropertyName, string.Empty);
            _centerTitle = base.CreateProperty(CenterTitlePropertyName, string.Empty);
            _leftFooter = base.CreateProperty(LeftFooterPropertyName, BatchingHeaderFooterOptions.Blank);
            _centerFooter = base.CreateProperty(CenterFooterPropertyName, BatchingHeaderFooterOptions.Blank);
            _rightFooter = base.CreateProperty(RightFooterPropertyName, BatchingHeaderFooterOptions.Blank);
            _leftHeader = base.CreateProperty(LeftHeaderPropertyName, BatchingHeaderFooterOptions.Blank);
            _centerHeader = base.CreateProperty(CenterHeaderPropertyName, BatchingHeaderFooterOptions.Blank);
            _rightHeader = base.CreateProperty(RightHeaderPropertyName, BatchingHeaderFooterOptions.Blank);
            _currentError = base.CreateProperty(CurrentErrorPropertyName, string.Empty);
            // The wrapper and the chart list property are both set before
            // GetSelectedChartlistDocument is called further down, since that call reads them.
            CurrentChartWrapper = currentChartWrapper;
            _currentChartlistDocument = base.CreateProperty(CurrentChartListPropertyName, currentChartlist);
            _currentChartlistDocument.ValueChanged += OnCurrentChartlistDocumentValueChanged;
            _isChartlistMode.ValueChanged += OnIsChartlistModeValueChanged;
            // Depends only on IsPrintMode; the dialog mode is readonly, so it needs no dependency.
            _isExportFileSelectionRequired = base.ComputeProperty(IsExportFileSelectionRequiredPropertyName, ComputeIsExportFileSelectionRequiredProperty);
            _isExportFileSelectionRequired.AddDependency(this, IsPrintModePropertyName);
            OutputHeaderText = (DialogMode == BatchingDialogMode.BatchOptions) ? BatchingDialogResources.OutputType : BatchingDialogResources.Output;
            _chartlistFileNameFile = base.ComputeProperty(ChartlistFileNamePropertyName, ComputeChartlistFileNameProperty);
            _chartlistFileNameFile.AddDependency(this, CurrentChartListPropertyName);
            _chartlistFileNameFile.AddDependency(this, IsChartlistModePropertyName);

            _browseChartlistCommand = new RelayCommand(BrowseChartlistCommandHandler);
            _clearAllHeadersFootersCommand = new RelayCommand(ClearAllHeadersFootersCommandHandler);
            _chooseFontCommand = new RelayCommand<TitleOrHeaderFooter>(ChooseFont);
            // OK is enabled exactly when the combined error text is empty, recomputed whenever
            // CurrentError changes value.
            _currentError.ValueChanged += (_, __) =>
            {
                this.OkEnabled = (CurrentError == string.Empty);
            };

            // The first options shown come from the selected document: the chart list in
            // batch-options mode, the single-chart wrapper in batching mode.
            var currentBatchOptionsDocument = GetSelectedChartlistDocument();
            // When the widget reports changed identifiers, the file selector is rebuilt but keeps
            // the user's current export options instead of resetting them from the document.
            _batchingStyleVM = new BatchingStyleWidgetViewModel(services, currentBatchOptionsDocument.BatchOptions, string.Empty)
            {
                IdentifiersChangedCommand = new StrongRelayCommand(() => UpdateFileSelector(preserveCurrentExportOptions: true))
            };
            _fileSelectorVM =
                new ExportFileSelectionWidgetViewModel(services, ExportJobInfo.CreateJobInfo(currentBatchOptionsDocument));
            // Runs after both widgets exist, because the setter writes into the style widget and
            // unpacks headings into this view model.
            BatchOptions = currentBatchOptionsDocument.BatchOptions;
            // Links the ChartlistFileName field to the same check SetCurrentError uses, so the
            // IDataErrorInfo indexer reports it for that binding.
            this._inputValidator.RegisterValidationField(ChartlistFileNamePropertyName, ValidateCurrentChartlist);

            _shouldSetSelectedBatchPreferencesAsDefault = CreateProperty("SetSelectedBatchPreferencesAsDefault", false);
            // No dependencies are registered for this computed value; each change handler below,
            // and SetFontInfo, calls Recompute itself.
            _shouldSetSelectedBatchPreferencesAsDefaultVisibility = ComputeProperty("ShouldSetSelectedBatchPreferencesAsDefaultVisibility", ComputeShouldSetSelectedBatchPreferencesAsDefaultVisibilityProperty);

            // Handlers are attached only after the initial BatchOptions assignment, so that
            // assignment does not run validation through them; validation then runs once
            // explicitly.
            this.PropertyChanged += OnBatchingDialogViewModelPropertyChanged;
            _batchingStyleVM.PropertyChanged += OnBatchStyleVmPropertyChanged;
            _fileSelectorVM.PropertyChanged += OnFileSelectorVmPropertyChanged;
            this.SetCurrentError();
        }

        // This is a bit custom fit for data bound properties only. Having the ui observe changes only
        // will help our data retreival experience and address a lot of issues with the current tie between
        // TO_Chartlist and the view model.
        private void OnIsChartlistModeValueChanged(object sender, ValueChangedEventArgs<bool> e)
        {
            // Toggling mode changes which document is selected, so it takes the same path as
            // picking a new chart list.
            OnSelectedChartlistDocumentChanged();
        }

        private void OnCurrentChartlistDocumentValueChanged(object sender, ValueChangedEventArgs<ChartlistDocument> e)
        {
            OnSelectedChartlistDocumentChanged();
        }

        private void OnSelectedChartlistDocumentChanged()
        {
            // Reloads options and the file selector from the newly selected document first, so the
            // visibility comparison sees the new values.
            ApplySelectedChartlistDocumentSettings();
            _shouldSetSelectedBatchPreferencesAsDefaultVisibility.Recompute();
        }

        /// <summary>
        /// Style changes can change the identifier count and so the job size, hence validation runs
        /// again.
        /// </summary>
        private void OnBatchStyleVmPropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            this.SetCurrentError();
            _shouldSetSelectedBatchPreferencesAsDefaultVisibility.Recompute();
        }

        private void OnFileSelectorVmPropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            // Only a HasError change affects validation; any other file selector change can still
            // alter export options and so the comparison with the default.
            if (args.PropertyName == "HasError")
            {
                this.SetCurrentError();
            }
            _shouldSetSelectedBatchPreferencesAsDefaultVisibility.Recompute();
        }

        private void OnBatchingDialogViewModelPropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            this.SetCurrentError();
            _shouldSetSelectedBatchPreferencesAsDefaultVisibility.Recompute();
        }

        /// <summary>
        /// Yields false when the user cancels the print dialog or declines to overwrite an existing
        /// export file.
        /// </summary>
        public override bool OnOkayClick()
        {
            if (!OnOkayClickImpl())
            {
                return false;
            }

            return true;
        }

        private ControllerStateWrapper StateWrapper
        {
            // Builds a new wrapper over the State and resource services on every read.
            get { return new ControllerStateWrapper(this.Services.GetServiceOrThrow<State>(), this.Services.GetServiceOrThrow<IStaticResourceManager>()); }
        }

        public BatchPreferences GenerateBatchPreferences()
        {
            // Job type follows the print/export toggle.
            var jobType = GetBatchJobType();
            var batchOptions = BatchOptions.With();
            // In single-chart mode the returned options carry no tickers, as the batching factory
            // replaces tickers with the chart's own identifiers when it opens.
            if (!IsChartlistMode)
            {
                batchOptions.Tickers = Enumerable.Empty<string>();
            }
            return new BatchPreferences(batchOptions, GetCurrentExportOptions(), jobType);
        }

        private BatchJobType GetBatchJobType()
        {
            return IsPrintMode ? BatchJobType.Print : BatchJobType.Export;
        }

        /// <summary>
        /// Baseline for the "set as default" comparison: in chart list mode the document's stored
        /// options and export options with the current job type, so job type alone never differs;
        /// otherwise the application-wide saved preferences.
        /// </summary>
        private BatchPreferences GetReferenceBatchPreferences()
        {
            if (IsChartlistMode)
            {
                var currentChart = GetSelectedChartlistDocument();
                return new BatchPreferences(currentChart.BatchOptions, currentChart.ExportOptions, GetBatchJobType());
            }
            else
            {
                return this.Services.GetServiceOrThrow<IApplicationService>().GetApplicationState().BatchPreferences;
            }
        }

        private bool OnOkayClickImpl()
        {
            if (IsPrintMode)
            {
                // Print mode needs no file checks; the print dialog decides whether OK proceeds.
                return PrintModeAdvance();
            }

            if (!FileSelectorVM.FileExists())
            {
                // Export to a file that does not exist proceeds with no prompt.
                return true; // nothing to check
            }

            var start = this.Services.GetServiceOrThrow<IDialogServices>()
                                .LaunchMessageBox("Overwrite existing file?", MessageBoxButton.YesNo,
                                                  MessageBoxImage.Exclamation);

            // Only an explicit Yes accepts; No leaves OK unaccepted.
            return (start == MessageBoxResult.Yes);
        }

        private bool PrintModeAdvance()
        {
            // pass batchOpt and grab PrintJobInfo
            var printInfo = CreatePrintJobInfo();
            // A null result from the print dialog is treated as cancel, so OK returns false and
            // PrintInfo keeps its previous value.
            if (printInfo == null)
            {
                return false;
            }
            // Chart and chart list paths are filled in after the dialog, from the currently
            // selected document.
            printInfo.ChartGuiFilePaths = GetCurrentChartFilePaths();
            printInfo.ChartlistGuiFilePath = GetCurrentChartlistFilePath();
            PrintInfo = printInfo;
            return true;
        }

        private PrintJobInfo CreatePrintJobInfo()
        {
            CanClose = false; // <- disable this form til after the print dialog is done
            OkEnabled = false;
            // The print dialog receives the current options with header, footer and title written
            // in.
            var printInfo = this.Services.GetService<IDialogServices>().LaunchPrintDialog(GetCurrentBatchOptions());
            CanClose = true;
            OkEnabled = true; // <- re-enable it now
            return printInfo;
        }

        /// <summary>
        /// Determines the result of the current validation rules and any textual error information
        /// to be shown to the user.
        /// </summary>
        private void SetCurrentError()
        {
            var maxChartCount = this.Services.GetService<IStaticResourceManager>().ConfigInfo.BatchJobChartLimit;

            // The batch-options editor skips all checks, so CurrentError keeps its empty initial
            // value and OK depends only on other settings.
            if (_dialogMode == BatchingDialogMode.BatchOptions)
            {
                return;
            }

            var sb = new StringBuilder();

            // Checked only in chart list mode; a valid list appends an empty line, which the final
            // Trim removes.
            if (this.IsChartlistMode)
            {
                sb.AppendLine(ValidateCurrentChartlist());
            }

            // A bad export path only matters when exporting.
            if (this.FileSelectorVM.HasError && !this.IsPrintMode)
            {
                sb.AppendLine("Invalid export path");
            }

            int totalChartCount = this.CalculateJobSize();
            var chartCountErr = string.Empty;
            // Example: with a limit of 100, a 30-chart list and 4 identifiers in Multiple mode
            // gives 120, which exceeds 100 and produces this message.
            if (totalChartCount > maxChartCount)
            {
                chartCountErr = string.Format(
                    "The approximate number of charts in this job, {0}, \nis more than the maximum allowed number of charts, {1}.",
                    totalChartCount,
                    maxChartCount);
            }
            else if (GetAndCacheChartlistSize() == 0 && GetSelectedChartlistDocument() != ChartlistDocument.Empty)
            {
                // Don't preemptively complain if no chartlist is selected yet
                chartCountErr = "No charts in selected chart list.";
            }

            // The footer shows only the chart count message, while CurrentError combines all
            // messages.
            DialogFooterError = chartCountErr;
            sb.AppendLine(chartCountErr);

            // Trim drops the line breaks left by empty AppendLine calls, so a run with no problems
            // yields string.Empty and enables OK.
            CurrentError = sb.ToString().Trim();
        }

        /// <summary>
        /// Example: 12 charts with 3 selected identifiers in Multiple mode gives 36; any other
        /// identifier mode gives 12.
        /// </summary>
        private int CalculateJobSize()
        {
            var chartsPerLoop = this.GetAndCacheChartlistSize();

            var multiples = (this.BatchingStyleVM.IdentifierMode == IdentifierSelectionMode.Multiple)
                ? this.BatchingStyleVM.GetSelectedIdentifiers().Count
                : 1;

            // checked makes a product beyond int.MaxValue throw OverflowException, which
            // propagates out of SetCurrentError.
            return checked(chartsPerLoop * multiples);

        }

        /// <summary>
        /// Counts the selected document's charts once per file path and counts again only when its
        /// last write time changes; an unchanged file reuses the stored count.
        /// </summary>
        private int GetAndCacheChartlistSize()
        {
            var chartlistDoc = GetSelectedChartlistDocument();
            var fp = chartlistDoc.DocumentInfo.GuiFilePathInfo;
            if (!this._chartlistChartCounts.ContainsKey(fp))
            {
                this._chartlistChartCounts.Add(fp, new ChartlistCacheData(chartlistDoc.DocumentInfo.LastWriteTimeUtc, chartlistDoc.ChartsCount()));
            }
            else if (this._chartlistChartCounts[fp].LastModified != chartlistDoc.DocumentInfo.LastWriteTimeUtc)
            {
                this._chartlistChartCounts[fp] = new ChartlistCacheData(chartlistDoc.DocumentInfo.LastWriteTimeUtc, chartlistDoc.ChartsCount());
            }
            return this._chartlistChartCounts[chartlistDoc.DocumentInfo.GuiFilePathInfo].ChartsCount;
        }

        private void ApplySelectedChartlistDocumentSettings()
        {
            // Order matters: options are loaded first, then the file selector is rebuilt from the
            // document's own export options, discarding the user's, and validation runs last
            // against both.
            BatchOptions = GetSelectedChartlistDocument().BatchOptions;
            UpdateFileSelector(preserveCurrentExportOptions: false);
            SetCurrentError();
        }

        private void UpdateFileSelector(bool preserveCurrentExportOptions)
        {
            // A fresh job info is built from the selected document and assigned to the selector,
            // preserving only export options when asked.
            var newFileSelector = ExportJobInfo.CreateJobInfo(GetSelectedChartlistDocument());

            if (preserveCurrentExportOptions)
            {
                newFileSelector.ExportOptions = this._fileSelectorVM.GetCurrentExportOptions();
            }
            this.FileSelectorVM.ExportJobInfo = newFileSelector;
        }

        #region Commands
        private void ClearAllHeadersFootersCommandHandler()
        {
            // Resets all six header and footer slots; titles and fonts are left unchanged.
            RightFooter = LeftFooter = CenterFooter = RightHeader = LeftHeader = CenterHeader = BatchingHeaderFooterOptions.Blank;
        }

        private void ChooseFont(TitleOrHeaderFooter headingType)
        {
            var dialogService = this.Services.GetServiceOrThrow<IDialogServices>();
            var fontInfo = GetFontInfo(headingType);
            // A null result means the font dialog was cancelled and the current font stays.
            fontInfo = dialogService.LaunchFontDialog(fontInfo);
            if (fontInfo == null)
            {
                return;
            }

            SetFontInfo(headingType, fontInfo);
        }

        private FontInfo GetFontInfo(TitleOrHeaderFooter headingType)
        {
            // Only Title and HeaderFooter are handled; any other value throws.
            switch (headingType)
            {
                case TitleOrHeaderFooter.Title:
                    return _titleFontInfo;
                case TitleOrHeaderFooter.HeaderFooter:
                    return _headerFooterFontInfo;
                default:
                    throw new ArgumentException("Unexpected type for TitleOrHeaderFooter enum");
            }
        }

        private void SetFontInfo(TitleOrHeaderFooter headingType, FontInfo fontInfo)
        {
            if (fontInfo == null)
            {
                throw new ArgumentNullException("fontInfo");
            }

            switch (headingType)
            {
                case TitleOrHeaderFooter.Title:
                    _titleFontInfo = fontInfo;
                    break;
                case TitleOrHeaderFooter.HeaderFooter:
                    _headerFooterFontInfo = fontInfo;
                    break;
                default:
                    throw new ArgumentException("Unexpected type for TitleOrHeaderFooter enum");
            }

            // Fonts live in plain fields that raise no change event, so visibility is recomputed
            // here explicitly.
            _shouldSetSelectedBatchPreferencesAsDefaultVisibility.Recompute();
        }

        private void BrowseChartlistCommandHandler()
        {
            var coordinator = this.Services.GetService<ICoordinator>();
            if (coordinator == null)
            {
                // Browsing cannot work without the coordinator, which marshals the open result
                // back to the UI thread.
                throw new InvalidOperationException(IcsApplicationStrings.CoordinatorServiceRequiredError);
            }

            var fileDialogResponse = Services.GetService<IDialogServices>().LaunchOpenDialog(FileType.CHARTLIST);
            // A cancelled or failed file dialog leaves the current chart list unchanged.
            if (fileDialogResponse.Status != IcsServiceStatus.Success)
            {
                return;
            }

            var task = this.Services.GetService<IChartlistsServices>().OpenDocumentAsync(fileDialogResponse.FilePath, false);

            // The opened document is assigned on the UI thread only when the task ran to
            // completion; a faulted or cancelled open leaves the selection as it was.
            coordinator.ContinueOnUI(
                    task,
                doc =>
                {
                    return CurrentChartlistDocument = doc;
                },
                TaskContinuationOptions.OnlyOnRanToCompletion);
        }
        #endregion

        #region Properties

        /// <summary>
        /// Example outcomes: export in either mode gives true, print in batch-options mode gives
        /// true, and print in batching mode gives false.
        /// </summary>
        private bool ComputeIsExportFileSelectionRequiredProperty()
        {
            if (!IsPrintMode)
            {
                return true;
            }
            else if (BatchingDialogMode.BatchOptions == DialogMode)
            {
                return true;
            }

            return false;
        }

        private FilePathInfo ComputeChartlistFileNameProperty()
        {
            return GetSelectedChartlistDocument().DocumentInfo.GuiFilePathInfo;
        }

        private bool ComputeAreBatchPreferencesEqualToDefault()
        {
            // Uses BatchPreferences.Equals to compare what OK would save against the baseline for
            // the current mode.
            var currentPreferences = GenerateBatchPreferences();
            var previousPreferences = GetReferenceBatchPreferences();
            return currentPreferences.Equals(previousPreferences);
        }

        private Visibility ComputeShouldSetSelectedBatchPreferencesAsDefaultVisibilityProperty()
        {
            // If we are not in the batch options dialog then we do not want to give such an option
            if (DialogMode != BatchingDialogMode.BatchOptions)
            {
                return Visibility.Collapsed;
            }

            // If we are in chartlist mode but have no valid chartlist selected
            // Then user does not have an option to select the options as default.
            if (IsChartlistMode && !IsCurrentChartlistValid())
            {
                return Visibility.Collapsed;
            }

            // If batch preferences are same as before just do not confuse the user
            if (ComputeAreBatchPreferencesEqualToDefault())
            {
                return Visibility.Collapsed;
            }

            return Visibility.Visible;
        }

        private bool IsCurrentChartlistValid()
        {
            // A missing document and the ChartlistDocument.Empty placeholder both count as no
            // selection.
            if (CurrentChartlistDocument == null)
            {
                return false;
            }

            if (CurrentChartlistDocument == ChartlistDocument.Empty)
            {
                return false;
            }
            return true;
        }

        #endregion

        #region Properties

        #region LeftFooter

        /// <summary>
        /// Each name constant is what CreateProperty receives, and some are also used in
        /// AddDependency as the property to watch; each matches its public property name.
        /// </summary>
        private const string LeftFooterPropertyName = "LeftFooter";

        private readonly ObservableProperty<BatchingHeaderFooterOptions> _leftFooter;

        #endregion

        #region RightFooter

        private const string RightFooterPropertyName = "RightFooter";

        private readonly ObservableProperty<BatchingHeaderFooterOptions> _rightFooter;

        #endregion

        #region CenterFooter

        private const string CenterFooterPropertyName = "CenterFooter";

        private readonly ObservableProperty<BatchingHeaderFooterOptions> _centerFooter;

        #endregion

        #region LeftHeader

        private const string LeftHeaderPropertyName = "LeftHeader";

        private readonly ObservableProperty<BatchingHeaderFooterOptions> _leftHeader;

        #endregion

        #region RightHeader

        private const string RightHeaderPropertyName = "RightHeader";

        private readonly ObservableProperty<BatchingHeaderFooterOptions> _rightHeader;

        #endregion

        #region CenterHeader

        private const string CenterHeaderPropertyName = "CenterHeader";

        private readonly ObservableProperty<BatchingHeaderFooterOptions> _centerHeader;

        #endregion

        #region IsPrintMode

        private const string IsPrintModePropertyName = "IsPrintMode";

        private readonly ObservableProperty<bool> _isPrintMode;

        #endregion IsPrintMode

        #region IsChartlistMode

        private const string IsChartlistModePropertyName = "IsChartlistMode";

        private readonly ObservableProperty<bool> _isChartlistMode;

        #endregion IsChartlistMode

        #region ChartlistFileName

        /// <summary>
        /// Also the key registered in the input validator, so the IDataErrorInfo indexer reports
        /// chart list errors for this binding.
        /// </summary>
        private const string ChartlistFileNamePropertyName = "ChartlistFileName";

        private readonly ComputedProperty<FilePathInfo> _chartlistFileNameFile;

        #endregion ChartlistFileName

        #region LeftTitle

        private const string LeftTitlePropertyName = "LeftTitle";

        private readonly ObservableProperty<string> _leftTitle;
        #endregion

        #region RightTitle

        private const string RightTitlePropertyName = "RightTitle";

        private readonly ObservableProperty<string> _rightTitle;
        #endregion

        #region CenterTitle

        private const string CenterTitlePropertyName = "CenterTitle";

        private readonly ObservableProperty<string> _centerTitle;

        #endregion

        #region CurrentChartlistDocument

        private const string CurrentChartListPropertyName = "CurrentChartlistDocument";

        private readonly ObservableProperty<ChartlistDocument> _currentChartlistDocument;

        #endregion CurrentChartlistDocument
        #endregion Properties

        #region CurrentError

        private readonly ObservableProperty<string> _currentError;

        private const string CurrentErrorPropertyName = "CurrentError";

        #endregion CurrentError

        #region IsExportFileSelectionRequired

        private const string IsExportFileSelectionRequiredPropertyName = "IsExportFileSelectionRequired";

        private readonly ComputedProperty<bool> _isExportFileSelectionRequired;

        #endregion IsExportFileSelectionRequired

        /// <summary>
        /// Fixed at construction; it decides which checks run, whether the default option can show,
        /// and the output heading text.
        /// </summary>
        private readonly BatchingDialogMode _dialogMode;
        private readonly ExportFileSelectionWidgetViewModel _fileSelectorVM;
        private readonly BatchingStyleWidgetViewModel _batchingStyleVM;

        #region Commands

        private readonly RelayCommand _browseChartlistCommand;
        private readonly RelayCommand _clearAllHeadersFootersCommand;
        /// <summary>
        /// Typed as ICommand because it holds a RelayCommand taking a TitleOrHeaderFooter argument.
        /// </summary>
        private readonly ICommand _chooseFontCommand;

        #endregion

        #region ShouldSetSelectedBatchPreferencesAsDefault

        private readonly ObservableProperty<bool> _shouldSetSelectedBatchPreferencesAsDefault;
        private readonly ComputedProperty<Visibility> _shouldSetSelectedBatchPreferencesAsDefaultVisibility;

        #endregion ShouldSetSelectedBatchPreferencesAsDefault

        #region ChartlistCacheData

        /// <summary>
        /// One chart-count cache entry: the count together with the file's last write time it was
        /// computed for.
        /// </summary>
        private struct ChartlistCacheData
        {
            private readonly DateTime _lastModified;
            private readonly int _chartsCount;

            public DateTime LastModified
            {
                get { return _lastModified; }
            }

            public int ChartsCount
            {
                get { return _chartsCount; }
            }

            public ChartlistCacheData(DateTime lastModified, int chartsCount)
            {
                _lastModified = lastModified;
                _chartsCount = chartsCount;
            }
        }

        #endregion ChartlistCacheData

        /// <summary>
        /// Shared by SetCurrentError and the input validator; an empty string means the chart list
        /// selection is valid.
        /// </summary>
        private string ValidateCurrentChartlist()
        {
            if (!IsCurrentChartlistValid())
            {
                return "No chartlist document selected.";
            }

            return string.Empty;
        }

        /// <summary>
        /// Returns the validator's message for the named field; ChartlistFileName is the only field
        /// registered.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                return this._inputValidator[columnName];
            }
        }

        public string Error
        {
            get
            {
                return this._inputValidator.Error;
            }
        }
    }
}
