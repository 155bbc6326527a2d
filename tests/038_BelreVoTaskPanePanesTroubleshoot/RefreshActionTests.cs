/*
 * Replaces Globals.CoiDirector with a recording Director, so every refresh the pane submits is
 * captured by its action ID. Actions are started by their list label through
 * IteratorHandlerViewModel.Run, or through an IteratorViewModel with a picked type and an
 * iteration count. Whether the user is signed in decides between a submission and a refusal
 * written to the log tree. The constructor resets the log tree and installs the director; Dispose
 * signs out and removes it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;
using Xunit;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Tests
{
    /// <summary>
    /// The troubleshooting pane's refresh actions go to the director's queue as COI actions while
    /// the user is connected; otherwise the pane's log tree says why nothing ran. The pane's
    /// iterator runs the refresh picked in its list as often as its box says, timing each run.
    /// </summary>
    public class RefreshActionTests : IDisposable
    {
        /// <summary>
        /// Only SubmitEvent records; the posting methods throw, so a refresh that posted instead of
        /// submitting would fail the test.
        /// </summary>
        private class Director : ICoiDirectorInternal, ICoiDirectorBatcher
        {
            public readonly List<string> Submitted = new List<string>();

            public void SubmitEvent(ICoiEvent coiEvent) => Submitted.Add(coiEvent.ActionID);
            public CoiContext Context => null;
            public void PostCoiEvent(ICoiEvent coiEvent) => throw new InvalidOperationException();
            public bool PostEventIfComponentLoaded(ICoiEvent coiEvent) => throw new InvalidOperationException();
            public void SetSetting(string name, object value) { }
            public object GetSetting(string name) => null;
            public int GetActiveWindow() => 0;
        }

        /// <summary>
        /// xUnit makes a new class instance for each test, so each test starts with an empty
        /// Submitted list.
        /// </summary>
        private readonly Director _director = new Director();

        public RefreshActionTests()
        {
            TreeLogViewModel.Initialize();
            // The pane reads the director from Globals, so it must be set before any action runs.
            Globals.CoiDirector = _director;
        }

        public void Dispose()
        {
            StandInSignIn.SignOut();
            Globals.CoiDirector = null;
        }

        [Fact]
        public void ARefreshIsSubmittedToTheDirectorWhileConnected()
        {
            StandInSignIn.SignIn("jdoe", "123456");

            IteratorHandlerViewModel.Run("Refresh Workbook");
            IteratorHandlerViewModel.Run("Refresh All =FDS Codes");
            IteratorHandlerViewModel.Run("No such action");

            // Each label maps to its own action ID in the order run, and the unknown label submits
            // nothing.
            Assert.Equal(new[] { "HarmonizedRefresh.Workbook", "ExcelLink.RecalcAll" }, _director.Submitted);
        }

        [Fact]
        public void OfflineTheRefreshIsRefusedInTheLogTree()
        {
            StandInSignIn.SignOut();

            IteratorHandlerViewModel.Run("Refresh Selection");

            Assert.Empty(_director.Submitted);
            // Signed out, nothing is submitted and the reason goes to the log tree instead.
            Assert.Contains("ERROR: Action requires BelreVo connection", TreeLogViewModel.ToString());
        }
    
        [Fact]
        public void TheIteratorRunsThePickedRefreshAsOftenAsAskedAndTimesEachRun() => Sta.Run(() =>
        {
            // The iterator needs an initialized Excel application and runs inside Sta.Run.
            Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Excel.ApplicationClass());
            StandInSignIn.SignIn("jdoe", "123456");
            var iterator = new IteratorViewModel();

            // With no refresh picked yet, running submits nothing.
            iterator.RunSelected();
            Assert.Empty(_director.Submitted);

            iterator.SelectedIteratorType = iterator.AllIteratorTypes.Single(item => item.Label == "Refresh Workbook");
            // Iterations is text; "2" makes the picked refresh run twice, and the log records each
            // iteration and the average time.
            iterator.Iterations = "2";
            iterator.RunSelected();

            Assert.Equal(new[] { "HarmonizedRefresh.Workbook", "HarmonizedRefresh.Workbook" }, _director.Submitted);
            var log = TreeLogViewModel.ToString();
            Assert.Contains("Iteration #2", log);
            Assert.Contains("Average", log);
        });
    }
}
