/*
 * Two processor events: a display-name change for one data child, carrying its new
 * ReportViewTitle, and an axis change for a set of data names. Both strip their names with
 * FormatPathForDataColumn. AxisChangeEventArgs has the same shape as ModifyAxisEventArgs but
 * derives from ProcessorEventArgs.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;

namespace BelreVo.Platform.Application.ICS.General.DataViewPlugin
{
    public class SeriesParentNameChangeEventArgs : ProcessorEventArgs
    {
        public string DataChildName { get; private set; }
        public ReportViewTitle NewDisplayName { get; private set; }

        public SeriesParentNameChangeEventArgs(string dataChildName, ReportViewTitle newDisplayName)
        {
            // A null dataChildName throws from Regex.Replace, while a null list in
            // AxisChangeEventArgs passes through as null.
            DataChildName = DataGridEventArgsHelper.FormatPathForDataColumn(dataChildName);
            NewDisplayName = newDisplayName;
        }
    }

    public class AxisChangeEventArgs : ProcessorEventArgs
    {
        public IEnumerable<string> DataNames { get; private set; }
        public AxisType Axis { get; private set; }

        public AxisChangeEventArgs(IEnumerable<string> dataNames, AxisType axis)
        {
            Axis = axis;
            DataNames = DataGridEventArgsHelper.FormatPathForDataColumn(dataNames);
        }
    }
}
