/*
 * Checks the settings dialog view models against the saved settings. Excel's dialog selects the
 * saved mode and not-available choice. It offers "Custom" only in the EqFds insert mode, falls
 * back when that mode is left, and writes the choices back on OK. Outlook's dialog writes its
 * startup, link, parsing and notification choices, and raises an IsMeetingsUser change after
 * Configure. Each test runs on an STA thread through Sta.Run, initialises Globals with an Office
 * application, and seeds the saved settings before building the view model. The saved values are
 * already selected right after construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Manager.ViewModel;
using Xunit;

namespace BelreVo.TaskPane.Manager.Tests
{
    /// <summary>
    /// The sidebar settings dialog's view model in Excel: its choices come from the enums and the
    /// manager's resources, the saved settings (registry, per application) are selected, and OK
    /// writes the choices back. The dialog itself is WPF.
    /// </summary>
    public class SettingsDialogTests
    {
        /// <summary>
        /// The application is initialised and the saved mode and not-available choice are seeded
        /// before body runs, so any dialog body creates starts from those values.
        /// </summary>
        private static void InExcel(ModeType mode, DataNAType dataNA, Action body)
        {
            Sta.Run(() =>
            {
                Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Excel.ApplicationClass());
                SidebarSettings.Mode.Value = mode;
                SidebarSettings.DataNA.Value = dataNA;
                body();
            });
        }

        [Fact]
        public void TheDialogSelectsTheSavedModeAndOffersACustomNotAvailableTextInInsertModeOnly() => InExcel(ModeType.FQL, DataNAType.NA, () =>
        {
            var dialog = new SidebarSettingsDialogViewModel();

            // The selected index equals (int)ModeType.FQL, so combo positions line up with enum
            // values.
            Assert.Equal(new[] { "EQ/ALVATEC insert", "FQL", "Screening expressions" }, dialog.Mode.ComboBoxItems.Select(item => item.Display));
            Assert.Equal((int)ModeType.FQL, dialog.Mode.SelectedComboBoxIndex);
            // In FQL mode there are no advanced options, and the not-available list has only three
            // entries, with no Custom.
            Assert.False(dialog.IsAdvancedOptionsSupported);
            Assert.Equal(new[] { "NA", "Blank cell", "Zero" }, dialog.DataNA.ComboBoxItems.Select(item => item.Display));

            // Switching to EqFds adds Custom as a fourth entry while keeping the NA selection.
            dialog.Mode.SelectedComboBoxIndex = (int)ModeType.EqFds;

            Assert.True(dialog.IsAdvancedOptionsSupported);
            Assert.Equal(new[] { "NA", "Blank cell", "Zero", "Custom" }, dialog.DataNA.ComboBoxItems.Select(item => item.Display));
            Assert.Equal((int)DataNAType.NA, dialog.DataNA.SelectedComboBoxIndex);
        });

        [Fact]
        public void LeavingInsertModeWithCustomChosenFallsBackToTheSavedChoice() => InExcel(ModeType.EqFds, DataNAType.Zero, () =>
        {
            var dialog = new SidebarSettingsDialogViewModel();
            // This is index 3, which exists only because the saved mode is EqFds.
            dialog.DataNA.SelectedComboBoxIndex = (int)DataNAType.Custom;
            Assert.True(dialog.IsDataNACustomized);

            // Leaving insert mode removes Custom, and the selection returns to the saved Zero, not
            // to NA.
            dialog.Mode.SelectedComboBoxIndex = (int)ModeType.Screening;

            Assert.Equal((int)DataNAType.Zero, dialog.DataNA.SelectedComboBoxIndex);
            Assert.Equal(3, dialog.DataNA.ComboBoxItems.Count);
        });

        [Fact]
        public void ASavedCustomChoiceFallsBackToNaOutsideInsertMode() => InExcel(ModeType.FQL, DataNAType.Custom, () =>
        {
            // A saved Custom choice cannot be shown in FQL mode, so NA is selected and the dialog
            // does not count as customised.
            var dialog = new SidebarSettingsDialogViewModel();

            Assert.Equal((int)DataNAType.NA, dialog.DataNA.SelectedComboBoxIndex);
            Assert.False(dialog.IsDataNACustomized);

            // OK writes the fallback, so the saved Custom is replaced by NA.
            dialog.OkCommand.Execute(null);

            Assert.Equal(DataNAType.NA, SidebarSettings.DataNA.Value);
        });

        [Fact]
        public void OkWritesTheChoicesToTheSettings() => InExcel(ModeType.FQL, DataNAType.NA, () =>
        {
            var dialog = new SidebarSettingsDialogViewModel();
            // The mode has to change to EqFds first. Otherwise the list has only three entries and
            // index 3, Custom, does not exist.
            dialog.Mode.SelectedComboBoxIndex = (int)ModeType.EqFds;
            dialog.DataNA.SelectedComboBoxIndex = (int)DataNAType.Custom;
            dialog.DataNACustomString = "n.a.";
            // Index 1 is read back as (DateFormatType)1, so date format positions map straight to
            // enum values.
            dialog.DateFormat.SelectedComboBoxIndex = 1;

            dialog.OkCommand.Execute(null);

            Assert.Equal(ModeType.EqFds, SidebarSettings.Mode.Value);
            Assert.Equal(DataNAType.Custom, SidebarSettings.DataNA.Value);
            Assert.Equal("n.a.", SidebarSettings.DataNACustomString.Value);
            Assert.Equal((DateFormatType)1, SidebarSettings.DateFormat.Value);
        });

        [Fact]
        public void OutlooksOkWritesTheChoicesToTheSettingsAndTheMeetingsTabShowsForMeetingsUsers() => Sta.Run(() =>
        {
            Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Outlook.ApplicationClass());
            // With Last saved, the custom home page starts unselected.
            OutlookSidebarSettings.OnStartup.Value = OnStartupType.Last;
            var dialog = new OutlookSidebarSettingsDialogViewModel();
            var changed = new List<string>();
            // Records every property name the dialog raises, so the test can check the
            // IsMeetingsUser notification.
            dialog.PropertyChanged += (sender, e) => changed.Add(e.PropertyName);

            Assert.Equal(new[] { "Last visited", "Blank page", "Custom home page" }, dialog.OnStartup.ComboBoxItems.Select(item => item.Display));
            Assert.False(dialog.CustomHomePageSelected);
            dialog.OnStartup.SelectedComboBoxIndex = (int)OnStartupType.Custom;
            Assert.True(dialog.CustomHomePageSelected);
            dialog.CustomSyvarelLink = "syvarel://Outlook/Sidebar/ShowReport?report=Main";
            dialog.ParsingMode.SelectedComboBoxIndex = (int)ParsingModeType.Auto;
            dialog.NotificationIcon.SelectedComboBoxIndex = (int)OnOff.Off;
            // Configure takes the loaded flag and the meetings-user flag from the dictionary. The
            // test then expects IsMeetingsUser to be true and its change to have been raised.
            dialog.Configure(new Dictionary<string, object> { { "ConfigurationLoaded", true }, { "IsMeetingsUser", true } });

            dialog.OKCommand.Execute(null);

            Assert.Equal(OnStartupType.Custom, OutlookSidebarSettings.OnStartup.Value);
            Assert.Equal("syvarel://Outlook/Sidebar/ShowReport?report=Main", OutlookSidebarSettings.CustomSyvarelLink.Value);
            Assert.Equal(ParsingModeType.Auto, OutlookSidebarSettings.ParsingMode.Value);
            // The notification choice is stored as a bool, so Off reads back as false.
            Assert.False(OutlookSidebarSettings.NotificationIcon.Value);
            Assert.True(dialog.IsMeetingsUser);
            Assert.Contains(nameof(dialog.IsMeetingsUser), changed);
        });
    }
}
