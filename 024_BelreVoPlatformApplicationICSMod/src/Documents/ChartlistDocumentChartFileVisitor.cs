/*
 * Collects the GUI file paths of every internal chart item in a chart list tree, walking group
 * items depth first in child order. Results accumulate in a per-instance list, so each extraction
 * uses a fresh visitor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    public class ChartlistDocumentChartFileVisitor
    {
        private readonly List<FilePathInfo> _chartFilePaths = new List<FilePathInfo>();

        private ChartlistDocumentChartFileVisitor() { } // prevent users from instantating this directly

        /// <summary>
        /// Visit returns false only when the document is not a ChartlistItemsWithChildren. In that
        /// case an empty sequence is returned; otherwise the gathered list is returned, which may
        /// itself be empty.
        /// </summary>
        public static IEnumerable<FilePathInfo> ExtractChartFilePaths(ChartlistDocument document)
        {
            var visitor = new ChartlistDocumentChartFileVisitor();

            bool anyVisited = visitor.Visit(document);

            if (!anyVisited)
            {
                return Enumerable.Empty<FilePathInfo>();
            }
            
            return visitor._chartFilePaths;
        }

        public bool Visit(ChartlistDocument document)
        {
            if (document == null)
            {
                throw new ArgumentNullException("document");
            }
            return Visit(document as ChartlistItemsWithChildren);
        }

        public bool Visit(ChartlistItemsWithChildren groupItem)
        {
            if (groupItem == null)
            {
                return false;
            }

            // Each child is tried first as a chart, then as a group, and the bool results of the
            // overloads show which cast matched. A child that is neither aborts the whole walk
            // with NotSupportedException.
            foreach (var child in groupItem.Children)
            {
                var chartItem = child as ChartlistInternalChart;

                if (!Visit(chartItem))
                {
                    var groupInnerItem = child as ChartlistItemsWithChildren;
                    if (!Visit(groupInnerItem))
                    {
                        throw new NotSupportedException(string.Format("Unsupported chart list internal item type: '{0}'", child.GetType()));
                    }
                }
            }

            return true;
        }

        public bool Visit(ChartlistInternalChart chartItem)
        {
            if (chartItem == null)
            {
                return false;
            }
            
            // Paths are appended in visit order, and duplicates are kept.
            _chartFilePaths.Add(chartItem.GuiFilePathInfo);

            return true;
        }
    }
}
