/*
 * Builds the child view models for the two file trees. The chart tree turns files whose signature
 * is exactly ".ICS_CHART" into draggable chart items and recurses into subdirectories. The
 * chartlist tree turns only ".ICS_CL" files into chartlist items and produces nothing for
 * subdirectories; any other file yields null from CreateViewModelFromModel in both trees.
 */
using System;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;

namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    internal class OnlineChartViewModel : OnlineFileSystemItemViewModel
    {
        /// <summary>
        /// Charts always report true to checks that read IsDraggable.
        /// </summary>
        public override bool IsDraggable => true;

        public OnlineChartViewModel(IServiceProvider services, OnlineFileInfo chart, OnlineChartDirectoryViewModel parent)
            : base(services, chart, parent, false)
        {
        }
    }

    internal class OnlineChartDirectoryViewModel : OnlineFileSystemDirectoryViewModel
    {
        public OnlineChartDirectoryViewModel(IServiceProvider services, OnlineDirectoryInfo dir, OnlineChartDirectoryViewModel parent)
            : base(services, dir, parent, true)
        {
        }

        protected override OnlineFileSystemItemViewModel CreateViewModelFromModel(OnlineFileSystemItemInfo item)
        {
            // If item is a .ICS_CHART, create an OnlineChartViewModel
            // Else, it is a directory - create a new OnlineChartDirectoryViewModel
            if (item is OnlineFileInfo)
            {
                // The comparison is exact and case sensitive, so a ".ics_chart" signature yields
                // null.
                if (item.GuiFilePathInfo.Signature == ".ICS_CHART")
                    return new OnlineChartViewModel(Services, item as OnlineFileInfo, this);

                return null;
            }

            // Any item that is not a file becomes a nested chart directory, with this directory as
            // its parent.
            return new OnlineChartDirectoryViewModel(Services, item as OnlineDirectoryInfo, this);
        }
    }


    internal class OnlineChartlistDirectoryViewModel : OnlineFileSystemDirectoryViewModel
    {
        public OnlineChartlistDirectoryViewModel(IServiceProvider services, OnlineDirectoryInfo dir, OnlineChartlistDirectoryViewModel parent)
            : base(services, dir, parent, false)
        {
        }

        protected override OnlineFileSystemItemViewModel CreateViewModelFromModel(OnlineFileSystemItemInfo item)
        {
            // If item is a .ICS_CL, create an OnlineChartlistViewModel
            // Else, return null
            if (item is OnlineFileInfo)
            {
                // The same exact match applies for ".ICS_CL". A subdirectory yields null here,
                // unlike in the chart tree.
                if (item.GuiFilePathInfo.Signature == ".ICS_CL")
                    return new OnlineChartlistViewModel(Services, item as OnlineFileInfo, this);
            }

            return null;
        }
    }
}
