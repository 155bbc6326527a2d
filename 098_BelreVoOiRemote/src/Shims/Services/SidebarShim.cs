/*
 * Posts sidebar resize requests as events through the event director: one expands the sidebar to a
 * width in a given unit, the other restores its width. No result is read back from either event.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Coi.Interfaces;
using BelreVo.OiRemote.Common.Enums;

namespace BelreVo.OiRemote.Shims.Services;

public class SidebarShim
{
    private readonly ICoiDirectorInternal _coiDirector;
    private readonly ICoiEventFactory _coiEventFactory;
    
    public SidebarShim(
        ICoiDirectorInternal coiDirector,
        ICoiEventFactory coiEventFactory)
    {
        _coiDirector = coiDirector;
        _coiEventFactory = coiEventFactory;
    }
    
    public void ExpandSidebar(double expandedWidth, Units unit)
    {
        // CoiEvent: Sidebar.ExpandSidebar
        // Parameters:
        // - expandedWidth (type: double) - expanded width
        // - unit (type: string) - name of the unit of expandedWidth
        // Return: void
        ICoiEvent coiEvent = _coiEventFactory.CreateCoiEvent();
        coiEvent.ActionID = "Sidebar.ExpandSidebar";
        // The width is passed as a double without any range or sign check.
        coiEvent.SetProperty("expandedWidth", expandedWidth);
        // The unit is sent as the enum member's name, not its numeric value, so renaming an enum
        // member changes what is sent.
        coiEvent.SetProperty("unit", unit.ToString());
        _coiDirector.PostCoiEvent(coiEvent);
    }
    
    public void RestoreSidebarWidth()
    {
        // CoiEvent: Sidebar.RestoreSidebarWidth
        // Parameters: none
        // Return: void
        ICoiEvent coiEvent = _coiEventFactory.CreateCoiEvent();
        coiEvent.ActionID = "Sidebar.RestoreSidebarWidth";
        _coiDirector.PostCoiEvent(coiEvent);
    }
}
