/*
 * Tests the popout and docking state kept in the registry, with no windows involved. InExcel runs
 * each body on an STA thread, after pointing Globals at a new Excel application and clearing that
 * application's popped states, so every test starts with nothing stored for Excel. The tests
 * persist PopoutControlSettings or DockingSettings and read them back through PopoutManager,
 * ReadWriteSettings and DockingSettings.FetchExisting. Switching Globals to a Word application
 * shows that the stored states are kept separately for each application.
 */
using System;
using System.Drawing;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Popout;
using BelreVo.TaskPane.Popout.Model;
using Xunit;

namespace BelreVo.TaskPane.Popout.Tests
{
    /// <summary>
    /// A popped-out pane keeps its state in the registry, under the application's sidebar settings
    /// (HKCU\Software\BelreVo\Sidebar\Settings\Excel\PopState). The windows themselves (user32, the
    /// Office window) do not exist under Mono: the state they keep is what is tested.
    /// </summary>
    public class PopoutTests
    {
        private static void InExcel(Action body)
        {
            Sta.Run(() =>
            {
                // The application is chosen before ClearPop, so only Excel's popped states are
                // cleared.
                Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Excel.ApplicationClass());
                Globals.PopoutRegistry.ClearPop();
                body();
            });
        }

        [Fact]
        public void APaneIsPoppedOutUntilItIsDockedBack() => InExcel(() =>
        {
            Assert.False(PopoutManager.HasPoppedSetting("Detail"));
            // Nothing is stored for Detail, so the default passed in, true, is returned.
            Assert.True(PopoutManager.GetStoredPoppedStateOrDefault("Detail", true));

            // Only the key name and location are set; the size reads back as DefaultWidth by
            // DefaultHeight.
            new PopoutControlSettings { KeyName = "Detail", FloatLocation = new Point(40, 50) }.Persist();
            Assert.True(PopoutManager.ShouldControlBeFloating("Detail"));
            var stored = ReadWriteSettings.ReadPopableSettings("Detail");
            Assert.Equal("Detail", stored.KeyName);
            Assert.Equal(new Point(40, 50), stored.FloatLocation);
            Assert.Equal(new Size(PopoutControlSettings.DefaultWidth, PopoutControlSettings.DefaultHeight), stored.FloatSize);

            // Docking back changes only the popped flag; the stored float location stays 40,50.
            PopoutManager.SetRegSettingToPoppedIn("Detail");
            Assert.False(PopoutManager.ShouldControlBeFloating("Detail"));
            Assert.False(PopoutManager.GetStoredPoppedStateOrDefault("Detail", true));
            Assert.Equal(new Point(40, 50), ReadWriteSettings.ReadPopableSettings("Detail").FloatLocation);
        });

        [Fact]
        public void PoppedStatesAreKeptPerApplicationAndClearedTogether() => InExcel(() =>
        {
            new PopoutControlSettings { KeyName = "Insert" }.Persist();
            Assert.True(PopoutManager.HasPoppedSetting("Insert"));

            // With Word as the application, Excel's stored Insert state is not visible.
            Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Word.ApplicationClass());
            Assert.False(PopoutManager.HasPoppedSetting("Insert"));

            Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Excel.ApplicationClass());
            // ClearPop removes every popped setting for Excel at once, so reading Insert returns
            // null.
            Globals.PopoutRegistry.ClearPop();
            Assert.Null(ReadWriteSettings.ReadPopableSettings("Insert"));
        });

        [Fact]
        public void TheDockedSideAndWidthAreKept() => InExcel(() =>
        {
            // The side is written as DockPosition.DockLeft and read back equal to
            // DockPosition.Left; the width and float size come back unchanged.
            new DockingSettings("DockSettings") { DockPos = DockPosition.DockLeft, DockedWidth = 410, FloatSize = new Size(500, 700) }.Persist();

            var stored = DockingSettings.FetchExisting("DockSettings");
            Assert.Equal(DockPosition.Left, stored.DockPos);
            Assert.Equal(410, stored.DockedWidth);
            Assert.Equal(new Size(500, 700), stored.FloatSize);
            Assert.Equal("DockSettings", stored.KeyName);
            // A key that was never persisted returns null instead of default settings.
            Assert.Null(DockingSettings.FetchExisting("NoSuchDockSettings"));
        });
    }
}
