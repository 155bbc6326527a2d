/*
 * Contract for a chartlist editor node that owns child items: it adds charts and groups, deletes
 * items, renames a child group asynchronously with a success result, and reaches the root
 * chartlist.
 */
using BelreVo.Platform.Application.ICS.Model.Documents;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    interface ChartlistInternalHierarchy
    {
        ChartlistItemsWithChildren ModelItemWithChildren { get; }
        void AddCharts(IEnumerable<OnlineChartViewModel> items);
        void DeleteElement(ChartlistInternalItem item);
        void AddGroup();
        Task<bool> RenameChildGroup(ChartlistInternalGroup group, string newName);
        /// <summary>
        /// Find the root chart list of the hierarchy
        /// </summary>
        OnlineChartlistViewModel GetRootChartlist();
    }
}
