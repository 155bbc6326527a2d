/*
 * Checks the sidebar-width service against a recording director that stores each post as its
 * action ID and SidebarParam joined by a space, so the final assertion reads every post in order.
 * Docking settings persisted under "DockSettings" before each call decide what the service posts.
 * Traced against the two expected posts: the restore before any expansion posts nothing, the
 * expansion posts 800, the next restore posts the persisted 410, and the expansion while the dock
 * is hidden posts nothing.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Pitchly.Services;
using BelreVo.TaskPane.Popout.Model;
using Xunit;

namespace BelreVo.TaskPane.Panes.Pitchly.Tests
{
    /// <summary>
    /// Pitchly widens the docked sidebar while its browser is open and gives it back its width:
    /// each change is the sidebar's Sidebar.SetDockedWidth action posted to the director.
    /// </summary>
    public class SidebarExpansionTests
    {
        private class Director : ICoiDirectorInternal
        {
            public readonly List<string> Posted = new List<string>();

            /// <summary>
            /// Joining the action ID and parameter makes each post one string, such as
            /// "Sidebar.SetDockedWidth 800".
            /// </summary>
            public void PostCoiEvent(ICoiEvent coiEvent) => Posted.Add(coiEvent.ActionID + " " + coiEvent.GetProperty("SidebarParam"));
            public CoiContext Context => null;
            /// <summary>
            /// Throws, so the test fails if the service posts through this path instead of
            /// PostCoiEvent.
            /// </summary>
            public bool PostEventIfComponentLoaded(ICoiEvent coiEvent) => throw new InvalidOperationException();
            public void SetSetting(string name, object value) { }
            public object GetSetting(string name) => null;
            public int GetActiveWindow() => 0;
        }

        [Fact]
        public void TheSidebarIsWidenedAndGivenBackItsWidthUnlessHidden() => Sta.Run(() =>
        {
            // A PowerPoint application is registered globally before any settings are persisted or
            // the service is built.
            Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.PowerPoint.ApplicationClass());
            // The width persisted here, 410, is the value the later restore must post back.
            new DockingSettings("DockSettings") { DockPos = DockPosition.DockRight, DockedWidth = 410 }.Persist();
            var director = new Director();
            var service = new CoiSidebarExpansionService(director);

            // If this restore posted anything, 410 would come first in Posted, so the expected
            // list shows it posts nothing before any expansion.
            service.RestoreOriginalSidebarWidth();
            service.ExpandSidebar("800");
            service.RestoreOriginalSidebarWidth();
            new DockingSettings("DockSettings") { DockPos = DockPosition.Hidden, DockedWidth = 410 }.Persist();
            service.ExpandSidebar("900");

            Assert.Equal(new[] { "Sidebar.SetDockedWidth 800", "Sidebar.SetDockedWidth 410" }, director.Posted);
        });
    }
}
