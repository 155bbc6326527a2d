using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Projects
{
    #region Base

    /// <summary>
    /// Basic methods of a chartlist tree
    /// </summary>
    internal abstract class ChartlistTreeBaseViewModel : TreeViewItemViewModel
    {
        /// <summary>
        /// Expand the tree to the specified item.
        /// </summary>
        /// <param name="path">Chart to show.</param>
        public abstract void SetSelectedChart(FilePathInfo path);

        /// <summary>
        /// lazyLoadChildren is passed straight to TreeViewItemViewModel.
        /// </summary>
        internal ChartlistTreeBaseViewModel(IServiceProvider services, TreeViewItemViewModel parentVM, bool lazyLoadChildren) : base(services, parentVM, lazyLoadChildren)
        {

        }
    }

    #endregion //Base

    #region Folder

    /// <summary>
    /// Basic methods of a chartlist tree folder.
    /// </summary>
    internal abstract class ChartlistTreeFolderBaseViewModel : ChartlistTreeBaseViewModel
    {
        /// <summary>
        /// Folder tree items cannot be selected.
        /// </summary>
        public override bool IsSelected { get { return false; } set { } }

        /// <summary>
        /// If not empty, this is the chart we need to expand the tree to show.
        /// </summary>
        protected FilePathInfo _chartNeedsSelected;

        internal ChartlistTreeFolderBaseViewModel(IServiceProvider services, TreeViewItemViewModel parentVM) : base(services, parentVM, true)
        {
            // Starts empty, meaning no chart is waiting to be shown under this folder.
            _chartNeedsSelected = FilePathInfo.Empty;
        }

    }
    #endregion //Folder
}
