/*
 * Changes the docked sidebar width by posting a Sidebar.SetDockedWidth COI event through the
 * director. Expanding first saves the current docked width from the stored dock settings, and
 * restoring later sends that width back. Nothing is saved or sent while the dock is hidden.
 */
using System;
using System.Globalization;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Pitchly.Interfaces;
using BelreVo.TaskPane.Popout.Model;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Pitchly.Services
{
    internal class CoiSidebarExpansionService : ISidebarExpansionService
    {
        private const string SettingsRegistryKey = "DockSettings";

        /// <summary>
        /// Zero until an expand records a width; it is not cleared after a restore, so a second
        /// restore resends the same value.
        /// </summary>
        private double _previousWidth;
        private readonly ICoiDirectorInternal _coiDirector;

        public CoiSidebarExpansionService(ICoiDirectorInternal coiDirector)
        {
            _coiDirector = coiDirector;
        }

        public void ExpandSidebar(string expandedWidth)
        {
            var dockingSettings = DockingSettings.FetchExisting(SettingsRegistryKey);
            if (dockingSettings.DockPos == DockPosition.Hidden)
            {
                return;
            }
            _previousWidth = dockingSettings.DockedWidth;
            ChangeSidebarWidth(expandedWidth);
        }

        public void RestoreOriginalSidebarWidth()
        {
            // A non-positive value means no width was recorded, so nothing is posted.
            if (_previousWidth <= 0)
            {
                Log.Debug("Cannot restore original sidebar width as previous width was not set or was incorrectly set to less " +
                          $"or equal to 0. Previous width: {_previousWidth}.");
                return;
            }
            
            // Invariant culture keeps the decimal point, so 350.5 is sent as "350.5" rather than
            // "350,5".
            ChangeSidebarWidth(_previousWidth.ToString(CultureInfo.InvariantCulture));
        }

        private void ChangeSidebarWidth(string width)
        {
            try
            {
                // If the created object is not an ICoiEvent, nothing is posted. Exceptions are
                // logged, not thrown, so callers see a normal return.
                if (!(new CoiEventImplClass() is ICoiEvent coiEvent)) return;
                coiEvent.ActionID = "Sidebar.SetDockedWidth";
                coiEvent.SetProperty("SidebarParam", width);
                _coiDirector.PostCoiEvent(coiEvent);
            }
            catch (Exception ex)
            {
                TPLogger.Error("Failed to change sidebar width", ex);
            }
        }
    }
}
