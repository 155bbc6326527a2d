using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Batching
{
    /// <summary>
    /// Encapsulates a model that describes the details for exporting a job.
    /// </summary>
    public abstract class BatchJobInfo
    {
        /// <summary>
        /// Gets or sets the options and information for the page setup of the export.
        /// </summary>
        public PageSetupInfo PageSetup { get; set; }

        /// <summary>
        /// Gets the batch options.
        /// </summary>
        public BatchOptions BatchOptions { get; private set; }

        /// <summary>
        /// Gets or sets the file path to the chartlist GUI file used for the export.
        /// </summary>
        public FilePathInfo ChartlistGuiFilePath { get; set; }

        /// <summary>
        /// Gets or sets the file paths to the chart GUI files used for the export.
        /// </summary>
        public IEnumerable<FilePathInfo> ChartGuiFilePaths
        {
            get { return _chartGuiFilePaths; }

            // Copies the sequence the caller passes in, so later changes to it do not affect the
            // job; a null value throws.
            set { _chartGuiFilePaths = new List<FilePathInfo>(value); }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="BatchJobInfo" /> class.
        /// </summary>
        /// <param name="batchOptions">The batch options.</param>
        /// <exception cref="ArgumentNullException">The <paramref name="batchOptions" /> is null.</exception>
        protected BatchJobInfo(BatchOptions batchOptions)
        {
            if ((BatchOptions)null == batchOptions)
            {
                throw new ArgumentNullException("batchOptions");
            }

            BatchOptions = batchOptions;

            // Default the chartlist GUI file path to empty.

            ChartlistGuiFilePath = FilePathInfo.Empty;
        }

        private List<FilePathInfo> _chartGuiFilePaths = new List<FilePathInfo>();
    }
}
