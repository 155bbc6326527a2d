/*
 * Tests ProgressMeter's nesting count, result codes, cancel handling and disabled mode against
 * RecordingWindow, which implements IProgressMeterImpl by logging each call as "name value". A
 * final test covers the view model's cancel command. The nesting count is a static RefCount shared
 * by all meters. Started sets it directly for each test. Tests in one xUnit class do not run in
 * parallel, so they do not disturb each other's count.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.OfficeProgressMeter;
using BelreVo.Utilities.OfficeProgressMeter.Helpers;
using BelreVo.Utilities.OfficeProgressMeter.ViewModel;
using Xunit;

namespace BelreVo.Utilities.OfficeProgressMeter.Tests
{
    /// <summary>
    /// The meter's window is WPF and does not run under Mono, and Start creates it, so the nested
    /// count is set here as Start would leave it and the window is a recording stand-in.
    /// </summary>
    public class ProgressMeterTests
    {
        [Fact]
        public void NestedOperationsShareOneWindow_WhichClosesWhenTheOutermostCompletes()
        {
            var window = new RecordingWindow();
            // A count of 2 stands for two nested Start calls: the first Complete brings it to 1
            // and leaves the window open, and the second brings it to 0 and disposes the window.
            var meter = Started(window, nestedStarts: 2);

            // Update is expected to send the status and then the progress to the window.
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESS, meter.Update("Loading", 40));
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESS, meter.Warn("slow"));
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESS, meter.Complete());
            Assert.False(window.Disposed);
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESS, meter.Complete());

            Assert.True(window.Disposed);
            // Only the outermost Complete writes the final "status Done" and "progress 100",
            // before the window is disposed.
            Assert.Equal(new[] { "status Loading", "progress 40", "warning slow", "status Done", "progress 100" }, window.Calls);
        }

        [Fact]
        public void RejectsProgressOver100_AndUpdatesOrCompletesWithoutAStart()
        {
            var window = new RecordingWindow();
            var meter = Started(window, nestedStarts: 1);

            // A progress over 100 returns BADRESULT and is never passed to the window.
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT, meter.UpdateProgress(101));
            Assert.DoesNotContain("progress 101", window.Calls);

            // force ends the meter whatever the count, so later updates and Completes find no
            // started meter and return BADRESULT.
            meter.Complete(force: true);
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT, meter.UpdateStatus("late"));
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT, meter.Complete());
        }

        [Fact]
        public void ACanceledMeterRefusesUpdates_AndADisabledOneShowsNothing()
        {
            // The window reports itself canceled from the start.
            var window = new RecordingWindow { IsCanceled = true };
            var meter = Started(window, nestedStarts: 1);

            Assert.True(meter.IsCanceled());
            // A canceled meter returns CANCEL and sends nothing to the window.
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_CANCEL, meter.Update("more", 50));
            Assert.Empty(window.Calls);
            meter.Complete(force: true);

            // The second constructor argument turns display off. Calls then return
            // SUCCESSNODISPLAY, and IsCanceled stays false even though the window reports a
            // cancel.
            var disabled = new ProgressMeter(new RecordingWindow { IsCanceled = true }, false);
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESSNODISPLAY, disabled.Update("x", 1));
            Assert.Equal(PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESSNODISPLAY, disabled.Complete());
            Assert.False(disabled.IsCanceled());
        }

        [Fact]
        public void CancelingTheWindowShowsCancelingOnce_AndOnlyWhenCancelable()
        {
            var model = new ProgressMeterViewModel(cancelable: true) { Status = "Working" };
            var canceledChanges = 0;
            // Counts only the PropertyChanged notifications for Canceled.
            model.PropertyChanged += (s, e) => canceledChanges += e.PropertyName == nameof(model.Canceled) ? 1 : 0;

            model.CancelCommand.Execute(null);
            // The second Execute changes nothing, so Canceled is raised only once.
            model.CancelCommand.Execute(null);

            Assert.True(model.Canceled);
            Assert.Equal("Canceling.", model.Status);
            Assert.True(model.Indeterminate);
            Assert.Equal(1, canceledChanges);

            // A model that is not cancelable cannot execute the cancel command, and executing it
            // anyway leaves Canceled false.
            var fixedModel = new ProgressMeterViewModel(cancelable: false);
            Assert.False(fixedModel.CancelCommand.CanExecute(null));
            fixedModel.CancelCommand.Execute(null);
            Assert.False(fixedModel.Canceled);
        }

        private static ProgressMeter Started(RecordingWindow window, int nestedStarts)
        {
            var meter = new ProgressMeter(window, true);
            // RefCount is static, and Start would create the WPF window, so the count is set
            // directly.
            ProgressMeter.RefCount = nestedStarts;
            return meter;
        }

        /// <summary>
        /// OnCancelled is never raised and SetParameters is ignored; Close only marks the window as
        /// disposed.
        /// </summary>
        private class RecordingWindow : IProgressMeterImpl
        {
            public readonly List<string> Calls = new List<string>();
            public bool IsCanceled;
            public bool Disposed;

            public event EventHandler<EventArgs> OnCancelled;

            public void Title(string title) => Calls.Add("title " + title);
            public void Status(string status) => Calls.Add("status " + status);
            public void Progress(byte progress) => Calls.Add("progress " + progress);
            public void Indeterminate(bool indeterminate) => Calls.Add("indeterminate " + indeterminate);
            public void AddWarning(string warning) => Calls.Add("warning " + warning);
            public bool Canceled() => IsCanceled;
            public void Show() => Calls.Add("show");
            public void Close() => Dispose();
            public void SetParameters(string title, string status, bool indeterminate, int ownerHwnd, bool cancelable) { }
            public void Dispose() => Disposed = true;
        }
    }
}
