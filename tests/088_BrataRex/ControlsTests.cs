/*
 * Checks the split button view model's Update and the accelerator key filter that marks listed
 * system-character keys as handled.
 */
using System;
using System.Collections.ObjectModel;
using BrataRex.SplitButton;
using EvtaTra.MessageHandlers;
using Xunit;

namespace BrataRex.Tests
{
    public class SplitButtonTests
    {
        [Fact]
        public void UpdateReplacesTextTagAndCommand_ABlankIconKeepsTheCurrentOne()
        {
            var command = new DMUtilities.RelayCommand(_ => { });
            var model = new SplitButtonViewModel("Insert", "INSERT", null, new ObservableCollection<MenuItemDataModel>(), "pack://icon/insert.png");
            var changed = new System.Collections.Generic.List<string>();
            model.PropertyChanged += (s, e) => changed.Add(e.PropertyName);

            // A blank icon argument, here a single space, leaves IconUri unchanged and raises no
            // change for it. Text, Tag and MainButtonCommand each notify once, in that order.
            model.Update("Update", "UPDATE", command, " ");

            Assert.Equal("Update", model.Text);
            Assert.Equal("UPDATE", model.Tag);
            Assert.Same(command, model.MainButtonCommand);
            Assert.Equal("pack://icon/insert.png", model.IconUri);
            Assert.Equal(new[] { "Text", "Tag", "MainButtonCommand" }, changed);

            model.Update("Update", "UPDATE", command, "pack://icon/update.png");
            Assert.Equal("pack://icon/update.png", model.IconUri);
        }
    }

    public class AcceleratorKeyFilterTests
    {
        /// <summary>
        /// Win32 message ids: WM_SYSCHAR arrives for Alt+key presses, WM_CHAR for ordinary typed
        /// characters.
        /// </summary>
        private const int WM_SYSCHAR = 0x0106;
        private const int WM_CHAR = 0x0102;

        [Theory]
        [InlineData(WM_SYSCHAR, 'o', true)]
        [InlineData(WM_SYSCHAR, 'C', true)]
        [InlineData(WM_SYSCHAR, 'x', false)]
        [InlineData(WM_CHAR, 'o', false)]
        public void OnlyTheListedAcceleratorKeysAreSwallowed(int message, char key, bool swallowed)
        {
            // Listed as 'O' and 'c', yet 'o' and 'C' are swallowed, so matching ignores case. A
            // WM_CHAR message for a listed key is not swallowed.
            var filter = new AcceleratorKeyFilter(new[] { 'O', 'c' });
            bool handled = false;

            filter.WndProc(IntPtr.Zero, message, new IntPtr(key), IntPtr.Zero, ref handled);

            Assert.Equal(swallowed, handled);
        }
    }
}
