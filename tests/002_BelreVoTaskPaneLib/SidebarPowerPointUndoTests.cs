/*
 * Tests RestoreUndoUntil, a non-public method reached by reflection, on a PowerPoint application
 * whose command bars are replaced by lists in memory. FindControl gives the undo list for id 128
 * and the redo list for any other id. Each ExecuteMso moves the top undo entry to the front of the
 * redo list, so the lists change as real undo steps would change them. The test starts with four
 * entries and expects true once the named step is undone.
 */
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using BelreVo.TaskPane.Lib.PowerPoint;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Xunit;

namespace BelreVo.TaskPane.Lib.Tests
{
    /// <summary>
    /// Undoing PowerPoint's steps down to a named one, through its undo and redo lists (the
    /// command bars' combo boxes 128 and 129, the most recent entry first).
    /// </summary>
    public class SidebarPowerPointUndoTests
    {
        private class UndoList : CommandBarComboBox
        {
            public readonly List<string> Entries = new List<string>();
            public int ListCount => Entries.Count;
            /// <summary>
            /// The index is 1-based, as in the command bars' combo boxes, so this[1] is Entries[0],
            /// the most recent step.
            /// </summary>
            public string this[int Index] => Entries[Index - 1];
            public bool Enabled { get; set; } = true;
            public void Execute() { }
        }

        private class UndoCommandBars : CommandBars
        {
            public readonly UndoList Undo = new UndoList();
            public readonly UndoList Redo = new UndoList();

            public CommandBarControl FindControl(object Type, object Id, object Tag, object Visible) => (int)Id == 128 ? Undo : Redo;
            public bool GetVisibleMso(string idMso) => true;
            public bool GetEnabledMso(string idMso) => true;
            public IEnumerator GetEnumerator() => new object[0].GetEnumerator();

            public void ExecuteMso(string idMso)
            {
                // Any idMso counts as one undo step: with Typing on top, Typing moves to the front
                // of Redo.
                Redo.Entries.Insert(0, Undo.Entries[0]);
                Undo.Entries.RemoveAt(0);
            }
        }

        private class UndoApplication : ApplicationClass, _Application
        {
            public readonly UndoCommandBars Bars = new UndoCommandBars();
            CommandBars _Application.CommandBars => Bars;
        }

        [Fact]
        public void RestoringUndoUntilANameUndoesTheStepsDownToItAndReportsSuccess()
        {
            var application = new UndoApplication();
            application.Bars.Undo.Entries.AddRange(new[] { "Typing", "Bold", "Insert Chart", "Move" });
            var sidebar = new SidebarPowerPointApplication(application);

            var restored = (bool)typeof(SidebarPowerPointApplication).GetMethod("RestoreUndoUntil", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(sidebar, new object[] { "Insert Chart" });

            Assert.True(restored);
            // Typing, Bold and Insert Chart are undone, which leaves only Move, the oldest entry.
            Assert.Equal(new[] { "Move" }, application.Bars.Undo.Entries);
        }
    }
}
