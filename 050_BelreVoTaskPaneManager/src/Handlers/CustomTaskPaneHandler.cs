using Microsoft.VisualBasic;
using Office = Microsoft.Office.Core;

namespace BelreVo.TaskPane.Manager.Handlers
{
    /// <summary>
    /// Makes the sidebar's custom task panes through the factory that Office handed the program's
    /// add-in; each pane hosts a <see cref="Controls.WinformAxHost"/>.
    /// </summary>
    internal static class CustomTaskPaneHandler
    {
        private const string AddinProgId = "BelreVo.OfficeAddin.1";
        private const string HostProgId = "BelreVo.TaskPaneManagerWinformAxHost.1";
        private const string Title = "Sidebar";

        /// <summary>
        /// A new pane, hidden, in the active window.
        /// </summary>
        internal static Office.CustomTaskPane CreateCustomTaskPane()
        {
            var addin = Interaction.CreateObject(AddinProgId);
            var factory = (Office.ICTPFactory)Interaction.CallByName(addin, "GetCustomTaskPaneFactory", CallType.Method);
            return factory.CreateCTP(HostProgId, Title);
        }
    }
}
