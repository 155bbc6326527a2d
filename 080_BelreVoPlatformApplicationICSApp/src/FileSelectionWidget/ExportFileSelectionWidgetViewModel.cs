/*
 * Adapts the generic file-selection view model to export jobs, offering export formats as the file
 * types. The static constructor fixes the list of offered formats once. Assigning an ExportJobInfo
 * fills FileName, DirectoryPath and SelectedFileType from the job's current output path and
 * format. Both validations build ExportOptions from those fields, store them in the job info and
 * ask ExportJobManager for the document's FileInfo. Any exception message from that call becomes
 * the validation error.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Linq;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Exporting;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Utility;

namespace BelreVo.Platform.Application.ICS.Application.FileSelectionWidget
{
    public class ExportFileSelectionWidgetViewModel : FileSelectionWidgetViewModel<ExportFormatType>
    {
        [SuppressMessage("Microsoft.Performance", "CA1810:InitializeReferenceTypeStaticFieldsInline", Justification = "Nested static constructors unable to initialize."),
        SuppressMessage("Microsoft.Performance", "CA1810:InitializeReferenceTypeStaticFieldsInline")]
        static ExportFileSelectionWidgetViewModel()
        {
            // A format is kept only if it passes IsFeatureAvailable and IsAccessibleOption. The
            // second check receives XML paired with whether BatchExportShowXMLOption is On. This
            // runs once per type, so a later change to that setting does not alter the list. An
            // empty list would make the base constructor's First() throw.
            AvailableExportFormatTypes =
                BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods.EnumAsEnumerable<ExportFormatType>(typeof(ExportFormatType))
                .Where(e => e.IsFeatureAvailable() && e.IsAccessibleOption(new Pair<Enum, Boolean>(ExportFormatType.XML, EnvironmentVariable.BatchExportShowXMLOption == BatchExportShowXMLOptionType.On)))
                .ToArray();

            // CreateExportOptions uses this to decide whether a separator must be put between the
            // directory and the file name.
            DirectorySeparatorString = Path.DirectorySeparatorChar.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Gets or sets an ExportJobInfo from interface.
        /// </summary>
        public ExportJobInfo ExportJobInfo
        {
            private get
            {
                return _exportJobInfo;
            }
            set
            {
                if (null == value)
                {
                    throw new ArgumentNullException("value");
                }

                // Every assignment re-seeds the three editable fields from the job and overwrites
                // whatever the user has typed.
                _exportJobInfo = value;
                this.OnExportJobInfoChanged();
            }
        }

        public ExportFileSelectionWidgetViewModel(IServiceProvider services, ExportJobInfo jobInfo)
            : base(services, AvailableExportFormatTypes)
        {
            if (null == jobInfo)
            {
                throw new ArgumentNullException("jobInfo");
            }

            // The base constructor has already created the properties with empty defaults. This
            // assignment then replaces them with the job's values.
            this.ExportJobInfo = jobInfo;

            this.FileNameInfoToolTip = FileSelectionWidgetResources.ExportFileNameInfoToolTip;

            this._cache = services.GetServiceOrThrow<TickerMetadataCache>();
        }

        private ExportOptions CreateExportOptions()
        {
            // For example, on Windows with DirectoryPath C:\Out, FileName chart and a format
            // described as xyz, the result is C:\Out\chart.xyz. With C:\Out\ no second separator
            // is added. An empty DirectoryPath gives just chart.xyz.
            Boolean isFolderMarkRequired =
                !this.DirectoryPath.EndsWith(DirectorySeparatorString, StringComparison.OrdinalIgnoreCase) &&
                !String.IsNullOrEmpty(this.DirectoryPath);
            String outputFilePath = this.DirectoryPath + (isFolderMarkRequired ? DirectorySeparatorString : String.Empty) + this.FileName + "." + this.SelectedFileType.GetDescription();

            var exportOption = new ExportOptions()
                {
                    OutputFilePath = outputFilePath,
                    OutputFormat = this.SelectedFileType
                };

            return exportOption;
        }

        private FileInfo CreateExportDocumentFileInfo(ref string errMsg)
        {
            // This overwrites the options on the shared ExportJobInfo, so running validation also
            // changes the job's output path and format.
            this.ExportJobInfo.ExportOptions = this.CreateExportOptions();
            Exception exception;
            FileInfo fileInfo = ExportJobManager.CreateExportDocumentFileInfo(this.ExportJobInfo, this._cache, out exception);
            // When no exception comes back, errMsg keeps whatever value the caller passed in.
            if (exception != null)
            {
                errMsg = exception.Message;
            }

            return fileInfo;
        }

        protected override String ValidateFileName()
        {
            String errMsg = String.Empty;

            // The FileInfo is thrown away, because only the error message matters here. This
            // replaces the base class's empty-name and invalid-character checks entirely.
            this.CreateExportDocumentFileInfo(ref errMsg);

            return errMsg;
        }

        protected override String ValidateDirectoryPath()
        {
            String errMsg = String.Empty;

            FileInfo exportDocumentPath = this.CreateExportDocumentFileInfo(ref errMsg);

            if (string.Empty != errMsg)
            {
                return errMsg;
            }

            // A missing FileInfo, or one with no directory, counts as valid. Only a directory that
            // exists in the path but not on disk gets reported.
            if (exportDocumentPath == null)
            {
                return string.Empty;
            }
            else
            {
                DirectoryInfo directory = exportDocumentPath.Directory;

                if (null == directory)
                {
                    return string.Empty;
                }
                else if (!directory.Exists)
                {
                    return "Directory does not exist.";
                }
            }

            return String.Empty;
        }

        public ExportOptions GetCurrentExportOptions()
        {
            // Unlike validation, this returns new options and leaves ExportJobInfo untouched.
            return this.CreateExportOptions();
        }

        private void OnExportJobInfoChanged()
        {
            ExportOptions exportOption = this.ExportJobInfo.ExportOptions;
            Utils.SplitOutputFilePathResult splitResult = Utils.SplitOutputFilePath(exportOption.OutputFilePath);
            String directoryPath = splitResult.DirectoryPath;
            // An empty directory in the job's path falls back to the user data directory. If that
            // lookup also fails, the directory path becomes empty.
            if (string.IsNullOrEmpty(directoryPath) && !AlvatecFileLocationsWrapper.TryGetUserDataDirectory(out directoryPath))
            {
                directoryPath = string.Empty;
            }
            String fileName = splitResult.FileName;

            if (string.IsNullOrEmpty(fileName))
            {
                // A placeholder name is used when the job's output path has no file name.
                fileName = "<CHARTNAME>_<ID>";
            }

            this.FileName = fileName;
            this.DirectoryPath = directoryPath;
            this.SelectedFileType = exportOption.OutputFormat;
        }

        private readonly TickerMetadataCache _cache;
        private ExportJobInfo _exportJobInfo;

        private static readonly ExportFormatType[] AvailableExportFormatTypes;
        private static readonly String DirectorySeparatorString;
    }
}
