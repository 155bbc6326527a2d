/*
 * Declares the tab operations: creating, activating, hiding, deleting, moving, renaming, locking
 * and pointing tabs at chart files. It also serializes the tabs' state to a string and tracks
 * which files are confirmed to exist.
 */
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System;

namespace BelreVo.Platform.Application.ICS.Application.TDI
{
    /// <summary>
    /// The members of ChartTabService that its callers use through the service; ChartTabService implements it.
    /// </summary>
    public interface IChartTabService
    {
        void RemoveAndDeleteTabWorkingChart(IEnumerable<IChartTab> tabs);
        /// <summary>
        /// Takes the ChartDocumentsManager and IChartsServices from the caller and returns the
        /// tabs' state as a string.
        /// </summary>
        string SerializeTabState(ChartDocumentsManager docMan, IChartsServices chartServices);
        IChartTabCollection Tabs { get; }
        IChartTab CreateTab();
        void Activate(IChartTab tab);
        void Hide(IChartTab tab);
        void Unhide(IChartTab tab);
        void Delete(IChartTab tab);
        void Move(IChartTab tab, int newIndex);
        void Rename(IChartTab tab, string label);
        void Lock(IChartTab tab);
        void Unlock(IChartTab tab);
        void SetChart(IChartTab tab, FilePathInfo chart);
        void SetWorkingChart(IChartTab tab, FilePathInfo workingChart);
        void ShowTabs();
        void HideTabs();
        event EventHandler<FilesExistEventArgs> ConfirmedFilesExistChanged;
        /// <summary>
        /// The setter takes a whole ReadOnlyCollection, so callers replace the list rather than
        /// edit it; the change event carries FilesExistEventArgs.
        /// </summary>
        ReadOnlyCollection<FilePathInfo> ConfirmedFilesExist { get; set; }
    }
}
