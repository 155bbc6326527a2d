/*
 * Tests the view model behind the progress meter windows: clamping of Progress, change
 * notifications, the cancel command and the warnings list. Each test builds a fresh model and
 * drives it only through its public properties and commands. PropertyChanged and CollectionChanged
 * are watched to check what a bound view would be told.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Xunit;

namespace BelreVo.Utilities.ProgressMeter.Tests
{
    /// <summary>
    /// The meter windows are WPF and do not run under Mono; this is the model they are bound to.
    /// </summary>
    public class ProgressMeterViewModelTests
    {
        [Fact]
        public void ProgressIsKeptBetween0And100_AndEveryChangeIsAnnounced()
        {
            var model = new ProgressMeterViewModel();
            var changed = new List<string>();
            model.PropertyChanged += (s, e) => changed.Add(e.PropertyName);

            model.Title = "Refreshing";
            model.Status = "Sheet 1 of 4";
            // 130 is clamped to 100 and -5 to 0. Each clamped set still raises one Progress
            // notification, which is why Progress appears twice in the expected list.
            model.Progress = 130;
            Assert.Equal(100, model.Progress);
            model.Progress = -5;
            Assert.Equal(0, model.Progress);

            Assert.Equal(new[] { "Title", "Status", "Progress", "Progress" }, changed);
        }

        [Fact]
        public void CancelWorksOnlyWhenCancelable_AndSwitchesToAnIndeterminateCancelingState()
        {
            var model = new ProgressMeterViewModel { Status = "Working" };
            // Cancel is disabled until Cancelable is set. Executing it then sets Canceled,
            // switches to indeterminate and replaces the "Working" status with the cancelling
            // text.
            Assert.False(model.CancelCommand.CanExecute(null));

            model.Cancelable = true;
            Assert.True(model.CancelCommand.CanExecute(null));
            model.CancelCommand.Execute(null);

            Assert.True(model.Canceled);
            Assert.True(model.Indeterminate);
            Assert.Equal("Cancellation in progress...", model.Status);
        }

        [Fact]
        public void WarningsListTheNewestFirst_AndResetTheBoundList()
        {
            var model = new ProgressMeterViewModel();
            var resets = 0;
            // Counts only Reset actions. Each AddWarning is expected to raise a Reset rather than
            // an Add, so two warnings give 2.
            model.Warnings.CollectionChanged += (s, e) => resets += e.Action == NotifyCollectionChangedAction.Reset ? 1 : 0;

            model.AddWarning("first");
            model.AddWarning("second");

            // Newest first: "second" was added last and is listed first.
            Assert.Equal(new[] { "second", "first" }, model.Warnings.Cast<string>());
            Assert.Equal(2, resets);
        }
    }
}
