using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Application.BatchJobApplication
{
    /// <summary>
    /// Adapter from chart document(s) to the Chartlist document
    /// </summary>
    public static class ActiveChartDocumentChartlistAdapter
    {
        /// <summary>
        /// Creates a Chartlist document from the chart document.
        /// </summary>
        public static ChartlistDocument Create(FilePathInfo chartDocumentPath)
        {
            // The wrapping chartlist has no document info of its own. Its only child is the single
            // chart at chartDocumentPath.
            var chartlistDocument = new ChartlistDocument(DocumentInfo.Empty);

            chartlistDocument.Children = new List<ChartlistInternalItem>()
            {
                new ChartlistInternalChart(chartDocumentPath)
            };

            return chartlistDocument;
        }

        /// <summary>
        /// Determines whether the specified batch job info represents a Chartlist constructed from data from a single chart document.
        /// </summary>
        /// <param name="jobInfo">Batch job to check if it is an adapter for.</param>
        /// <param name="chartDocumentPath">Source chart file path</param>
        /// <returns><c>true</c> if  <paramref name="jobInfo"/> adapter chartlist wrapper around one chart document; otherwise, <c>false</c>.</returns>
        /// <remarks>
        /// Although currently the the job info has the relevant info, it can change in the future. Therefore,
        /// we compare the actual document file names for exact match.
        /// </remarks>
        public static bool IsAdapter(BatchJobInfo jobInfo, FilePathInfo chartDocumentPath)
        {
            Contract.Requires(jobInfo != null);

            // A job that came from a real chartlist file can never be an adapter.
            if (jobInfo.ChartlistGuiFilePath != FilePathInfo.Empty) return false;

            // Matches only when the job lists exactly one chart path and that path equals
            // chartDocumentPath. Zero paths, or two or more, return false.
            return SingletonEnumerable.Create(chartDocumentPath).SequenceEqual(jobInfo.ChartGuiFilePaths);
        }
    }
}
