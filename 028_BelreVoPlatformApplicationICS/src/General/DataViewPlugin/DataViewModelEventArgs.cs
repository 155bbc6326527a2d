/*
 * Event arguments a data view sends to its view model, plus the helper that normalizes data names.
 * Every argument class here that carries names passes them through FormatPathForDataColumn in its
 * constructor, so consumers receive the same stripped form that DataViewColumnSortValue stores.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;

namespace BelreVo.Platform.Application.ICS.General.DataViewPlugin
{
    public static class DataGridEventArgsHelper
    {
        public static string FormatPathForDataColumn(this string originalPath)
        {
            // The pattern matches any single character among { } ( ) [ ] / . , =, and each match
            // is removed: "Series(1).Value" becomes "Series1Value". A new Regex is built on every
            // call, and a null path throws from Replace.
            Regex rxColumn = new Regex(@"{|}|\(|\)|\[|\]|\/|\.|\,|=");
            return rxColumn.Replace(originalPath, "");
        }

        public static IEnumerable<string> FormatPathForDataColumn(this IEnumerable<string> originalPaths)
        {
            // A null list passes through as null instead of throwing.
            if (originalPaths == null)
            {
                return originalPaths;
            }
            // ToList runs the stripping once and returns a snapshot, so later changes to the input
            // sequence are not reflected.
            return originalPaths.Select(originalPath => FormatPathForDataColumn(originalPath)).ToList();
        }
    }

    public abstract class DataViewModelEventArgs : ViewModelEventArgs
    {
        protected DataViewModelEventArgs()
        {
        }
    }

    public class DeleteSeriesDataViewModelEventArgs : DataViewModelEventArgs
    {
        public IEnumerable<string> DataNames { get; private set; }
        public bool CanDeleteComparisonSeries { get; private set; }

        public DeleteSeriesDataViewModelEventArgs(IEnumerable<string> dataNames, bool canDeleteComparisonSeries)
        {
            // The names are stripped here, so DataNames may be null only when null was passed in.
            DataNames = DataGridEventArgsHelper.FormatPathForDataColumn(dataNames);
            CanDeleteComparisonSeries = canDeleteComparisonSeries;
        }
    }

    public class RequestRefreshEventArgs : DataViewModelEventArgs
    {
    }

    public class SetSeriesVisiblityEventArgs : DataViewModelEventArgs
    {
        public IEnumerable<string> DataNames { get; private set; }
        public bool Visible { get; private set; }

        public SetSeriesVisiblityEventArgs(IEnumerable<string> dataNames,
            bool visible)
        {
            // Stored stripped, in the same form as the data view's column names.
            DataNames = DataGridEventArgsHelper.FormatPathForDataColumn(dataNames);
            Visible = visible;
        }
    }
    
    public class ModifyAxisEventArgs : DataViewModelEventArgs
    {
        public IEnumerable<string> DataNames { get; private set; }
        public AxisType Axis { get; private set; }

        public ModifyAxisEventArgs(IEnumerable<string> dataNames, AxisType axis)
        {
            Axis = axis;
            // Assignment order does not matter; neither value depends on the other.
            DataNames = DataGridEventArgsHelper.FormatPathForDataColumn(dataNames);
        }
    }
}
