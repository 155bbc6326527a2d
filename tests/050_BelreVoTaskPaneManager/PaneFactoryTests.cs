using System.Collections.Generic;
using BelreVo.TaskPane.Lib;
using Xunit;
using PaneType = BelreVo.TaskPane.Manager.PaneFactory.PaneType;

namespace BelreVo.TaskPane.Manager.Tests
{
    /// <summary>
    /// The pane factory's table of panes: each application's insert, edit and detail pane share one tab
    /// id and heading; OI Remote's panes come from its feature definitions, not from the table. The
    /// panes themselves are WPF controls.
    /// </summary>
    public class PaneFactoryTests
    {
        [Fact]
        public void EachPaneTypeHasItsTabAndHeadingAndOiRemoteIsNotInTheTable()
        {
            var panes = PaneFactory.PaneClassDictionary;

            Assert.Equal(Globals.Constants.TabIdInsert, panes[PaneType.WordInsert].Id);
            Assert.Equal(Globals.Constants.TabDisplayNameEdit, panes[PaneType.PowerPointEdit].DisplayName);
            Assert.Equal(PaneType.OutlookMain, panes[PaneType.OutlookMain].PType);
            Assert.Throws<KeyNotFoundException>(() => panes[PaneType.OIRemote]);
        }
    }
}
