/*
 * Contract for widening the sidebar to a given width and undoing it.
 */
namespace BelreVo.TaskPane.Panes.Pitchly.Interfaces
{
    internal interface ISidebarExpansionService
    {
        void ExpandSidebar(string expandedWidth);
        void RestoreOriginalSidebarWidth();
    }
}
