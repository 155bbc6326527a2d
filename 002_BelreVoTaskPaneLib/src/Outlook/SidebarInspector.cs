/*
 * Pairs an Outlook object key for the selection with its principal action button.
 */
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Lib.Outlook
{
    public struct SidebarInspector
    {
        public OutlookObjKey Selection;
        public PrincipalActionButton ActionButton;
    }
}
