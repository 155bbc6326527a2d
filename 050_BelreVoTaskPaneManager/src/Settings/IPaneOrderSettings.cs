using System.Collections.Generic;

namespace BelreVo.TaskPane.Manager.Settings
{
    /// <summary>
    /// Stores the drag-and-drop toggle and two tab orders: a default one and the current one.
    /// </summary>
    public interface IPaneOrderSettings
    {
        // Get or set the setting to allow drag and drop manipulation on the tabs to toggle order.
        void SaveAllowDragAndDropTabsSetting(bool allowDragAndDropTabs);
        bool GetAllowDragAndDropTabsSetting();

        // Save/retrieve a default tab order for a users.
        void SaveDefaultTabOrder(IEnumerable<PaneOrderModel> paneModels);
        IEnumerable<PaneOrderModel> GetDefaultTabOrder();

        // Save/retrieve the current tab order for users.
        void SaveCurrentTabOrder(IEnumerable<PaneOrderModel> paneModels);
        IEnumerable<PaneOrderModel> GetCurrentTabOrder();
    }
}
