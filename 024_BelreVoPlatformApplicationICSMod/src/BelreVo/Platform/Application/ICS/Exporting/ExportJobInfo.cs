using System;
using System.Windows;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Utility;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    /// <summary>
    /// Encapsulates a model that describes the details for exporting a job.
    /// </summary>
    public sealed class ExportJobInfo : BatchJobInfo
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ExportJobInfo"/> class with the specified
        /// batch options and page setup.
        /// </summary>
        /// <param name="batchOptions">Stores properties for configuring a batch operation.</param>
        /// <param name="pageSetup">Stores configuration regarding the page's properties.</param>
        /// <exception cref="ArgumentNullException">
        /// The <paramref name="pageSetup"/> parameter was null.
        /// </exception>
        public ExportJobInfo(
            BatchOptions batchOptions,
            PageSetupInfo pageSetup)
            :
                base(batchOptions)
        {
            if (null == pageSetup)
            {
                throw new ArgumentNullException("pageSetup");
            }

            // Normalize the page size.

            PageSetup =
                PageSetupInfo.ChangePageSize(pageSetup, NormalizePageSize(pageSetup));

            // Set the page resolution.

            PageSetup = PageSetup.With(null, null, GetPageResolution());
        }

        /// <summary>
        /// Creates an instance of an <see cref="ExportJobInfo" /> object based on the general
        /// settings defined in a <see cref="ChartlistDocument" />.  This method is suitable for
        /// bootstrapping a set of settings that can be modified further (in conjunction with a
        /// caching mechanism such as the Mru (most recently used)).
        /// </summary>
        /// <returns>
        /// A <see cref="ExportJobInfo" /> object that represents the base configuration state
        /// as defined in a <see cref="ChartlistDocument" />.
        /// </returns>
        /// <exception cref="ArgumentNullException">
        /// <paramref name="chartlist" /> is null.
        /// </exception>
        public static ExportJobInfo CreateJobInfo(ChartlistDocument chartlist)
        {
            if (null == chartlist)
            {
                throw new ArgumentNullException("chartlist");
            }

            // Always starts from North America Letter; the constructor then orients and sets the
            // resolution of that page.
            return new ExportJobInfo(
                chartlist.BatchOptions,
                PageSetupInfo.NorthAmericaLetter)
            {
                ChartGuiFilePaths = ChartlistDocument.ExtractChartFilePathsInOrder(chartlist),
                ExportOptions = chartlist.ExportOptions,
                ChartlistGuiFilePath = chartlist.DocumentInfo.GuiFilePathInfo,
            };
        }

        /// <summary>
        /// Gets or sets the options for exporting a family of charts.
        /// </summary>
        public ExportOptions ExportOptions { get; set; }

        /// <summary>
        /// Returns the default resolution unless the environment override lies between 1 and the
        /// default inclusive, so the override can only lower the resolution, never raise it.
        /// </summary>
        private int GetPageResolution()
        {
            int pageResolution = PageSetupInfo.DefaultPageResolution;

            // Holdover from prior initialization process.

            int envVarOverrideResolution =
                EnvironmentVariable.BatchExportPageResolutionOverride;

            const int MinBatchExportPageResolution = 1;
            // An override of 0 or less, or one above the default, is treated as unset and ignored.
            bool validOverrideValue =
                (envVarOverrideResolution >= MinBatchExportPageResolution && envVarOverrideResolution <= pageResolution);
            if (!validOverrideValue)
            {
                return pageResolution;
            }

            return envVarOverrideResolution;
        }

        /// <summary>
        /// Reads the orientation from BatchOptions, so the base constructor must have set
        /// BatchOptions before this runs.
        /// </summary>
        private Size NormalizePageSize(PageSetupInfo pageSetup)
        {
            if (null == pageSetup)
            {
                throw new ArgumentNullException("pageSetup");
            }

            PageLayoutInfo.PageOrientationType orientation = BatchOptions.PageLayout.PageOrientation;
            Size pageSize = pageSetup.PageSize;
            switch (orientation)
            {
                // Landscape puts the longer side across, whatever the orientation of the page
                // setup passed in.
                case PageLayoutInfo.PageOrientationType.Landscape:
                    {
                        return new Size()
                        {
                            Width = Math.Max(pageSize.Width, pageSize.Height),
                            Height = Math.Min(pageSize.Width, pageSize.Height),
                        };
                    }
                // Portrait puts the shorter side across, so a page of 11 by 8.5 becomes 8.5 by 11.
                case PageLayoutInfo.PageOrientationType.Portrait:
                    {
                        return new Size()
                        {
                            Width = Math.Min(pageSize.Width, pageSize.Height),
                            Height = Math.Max(pageSize.Width, pageSize.Height),
                        };
                    }
                // Any orientation not listed here throws, which means a job cannot be built for
                // it.
                default:
                    {
                        // If needed, implement additional affordances for new options when added.

                        throw new System.NotSupportedException(string.Format(
                            "Page Orientation '{0}' is not supported.",
                            orientation.ToString()));
                    }
            }
        }

    }
}
