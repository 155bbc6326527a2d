/*
 * Drives the linked items wizard through the interface its host uses, and checks four things: how
 * items sort, which keys the selection gives, how the source-file filter behaves, and how the
 * layout holds when the form is widened. It also checks that column widths survive from one form
 * instance to the next. Each test builds its own form. The constructor and Dispose both delete the
 * settings key, so a width saved by one test cannot reach another. The width test also needs a
 * clean key to start from defaults. Items are added with one-based keys before InitLinkedItemsForm
 * hands the form its handler object.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.BelroRen.LinkedItemWizardForm.Tests
{
    /// <summary>
    /// The linked items wizard (WinForms, on Xvfb) as its Visual Basic host drives it through
    /// IXLinkedItemsForm; the host's handlers are the test's. Its column widths and sorted column
    /// are kept in the registry key of its settings store.
    /// </summary>
    public class LinkedItemsFormTests : IDisposable
    {
        /// <summary>
        /// The width test reads the entry "Value" of this key under HKEY_CURRENT_USER directly.
        /// </summary>
        private const string SettingsKey = @"SOFTWARE\BelreVo\RalroMex\SourceDocumentManager\DMXL\LinkedItemWizardForm";

        public LinkedItemsFormTests()
        {
            // Passing false makes a missing key a no-op, so the first run on a clean profile does
            // not throw.
            Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, false);
        }

        public void Dispose()
        {
            Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, false);
        }

        /// <summary>
        /// A row as the host writes it: link type, value, item, address, source file, path,
        /// context, created, updated, sheet, cell, column, row.
        /// </summary>
        private static string[] Row(string sheet, string column, int row)
        {
            // The cell reference joins sheet, column and row, so Row("Sheet1", "B", 10) gives
            // "Sheet1!B10", cell "B10", column "B" and row "10".
            return new[] { "XL", "1.5", "Revenue", sheet + "!" + column + row, "model.xlsx", "/data/model.xlsx", "", "2024-01-01", "2024-01-02", sheet, column + row, column, row.ToString() };
        }

        [Fact]
        public void ItemsAreSortedByTheirCellsAndSelectedItemsGiveTheirKeys()
        {
            using (var form = new XLinkedItems())
            {
                form.Show();
                IXLinkedItemsForm wizard = form;
                // Keys are i + 1, so key 1 is Sheet2!A1, key 2 is Sheet1!B10, key 3 is Sheet1!B9
                // and key 4 is Sheet1!AA9. The expected order 4, 3, 2, 1 means the sort goes by
                // sheet first, then by column as text ("AA" before "B"), then by row as a number
                // (9 before 10).
                var rows = new[] { Row("Sheet2", "A", 1), Row("Sheet1", "B", 10), Row("Sheet1", "B", 9), Row("Sheet1", "AA", 9) };
                for (var i = 0; i < rows.Length; i++)
                    wizard.AddListItem(i + 1, ref rows[i]);

                // No item is selected after initialisation, so the key list starts empty.
                wizard.InitLinkedItemsForm(new Host(), 0);
                Assert.Empty(wizard.GetSelectedItemKeys());

                wizard.SelectAllItems(true);
                Assert.Equal(new[] { "4", "3", "2", "1" }, wizard.GetSelectedItemKeys());

                // Clearing the list also empties the keys the selection gives.
                wizard.ClearLinkedItemList();
                Assert.Empty(wizard.GetSelectedItemKeys());
            }
        }

        [Fact]
        public void TheSourceFilterIsRememberedAndEnablesEditingItsDefinitions()
        {
            using (var form = new XLinkedItems())
            {
                IXLinkedItemsForm wizard = form;
                var sources = new[] { "(All source files)", "model.xlsx", "notes.docx" };
                // "notes.docx" is the third entry, so the expected index is 2.
                wizard.SetUpSourceFilesDropdown("notes.docx", ref sources, true);
                wizard.SetEditDocDefnState();
                Assert.Equal(2, wizard.SourceFileIndex());
                Assert.Equal("notes.docx", wizard.GetSourceName());

                var single = new[] { "(All source files)" };
                // With only the all-files entry present, the requested name cannot be matched. The
                // index falls back to 0 and the source name reads as empty.
                wizard.SetUpSourceFilesDropdown("notes.docx", ref single, true);
                Assert.Equal(0, wizard.SourceFileIndex());
                Assert.Equal(string.Empty, wizard.GetSourceName());

                var kinds = new[] { "Workbook", "Active sheet", "Selection" };
                // The test expects the partial text "act" to pick "Active sheet", the second of
                // the three kinds.
                wizard.SetUpShowLinksFromDropdown("act", 3, ref kinds);
                Assert.Equal("Active sheet", wizard.GetSourceType());
            }
        }

        [Fact]
        public void ColumnWidthsAreKeptWhenTheFormClosesAndRestoredOnTheNextOpening()
        {
            using (var form = new XLinkedItems())
            {
                form.Show();
                // Finds the list view by control name, searching nested controls because the
                // second argument is true.
                var list = form.Controls.Find("QAlistViewLinkedItems", true).OfType<ListView>().Single();
                list.Columns[2].Width = 123;
                // Closing the form is what stores the widths. The registry is read only after the
                // using block.
                form.Close();
            }
            using (var key = Registry.CurrentUser.OpenSubKey(SettingsKey))
                Assert.Equal("123", key.GetValue("Value"));

            // This form is never shown, yet the saved width is already in place, so it is restored
            // before Show.
            using (var form = new XLinkedItems())
            {
                var list = form.Controls.Find("QAlistViewLinkedItems", true).OfType<ListView>().Single();
                Assert.Equal(123, list.Columns[2].Width);
            }
        }

        [Fact]
        public void TheListAndEveryControlStandApartInsideTheFormAlsoWhenItIsWidened()
        {
            using (var form = new XLinkedItems())
            {
                form.Show();
                var list = form.Controls.Find("QAlistViewLinkedItems", true).OfType<ListView>().Single();
                int narrow = list.Width;
                // The same checks run first at the normal width and then after the width toggle
                // button is clicked.
                foreach (var widen in new[] { false, true })
                {
                    if (widen)
                        form.Controls.Find("QAbtnMaxMinWidth", true).OfType<Button>().Single().PerformClick();
                    var controls = form.Controls.Cast<Control>().ToList();
                    // Controls holds only top-level children, and exactly 14 are expected.
                    Assert.Equal(14, controls.Count);
                    foreach (var control in controls)
                    {
                        Assert.True(form.ClientRectangle.Contains(control.Bounds), control.Name + " " + control.Bounds);
                        // Rectangle.IntersectsWith uses strict comparisons, so controls whose
                        // edges only touch do not count as overlapping.
                        Assert.DoesNotContain(controls, other => other != control && other.Bounds.IntersectsWith(control.Bounds));
                    }
                }
                // After widening, the list must still be visible, taller than 100 and wider than
                // it was at first.
                Assert.True(list.Visible && list.Height > 100 && list.Width > narrow);
            }
        }

        /// <summary>
        /// Every handler does nothing. FileFullName returns the same file name that Row writes into
        /// each item.
        /// </summary>
        private class Host : IXLinkItemsEventHandlers
        {
            public void ViewSource(bool updateFormulaBar) { }
            public void EditSource() { }
            public void UnLink() { }
            public bool OnlyLimboSelected() { return false; }
            public string FileFullName() { return "model.xlsx"; }
            public void ItemClicked(bool updateFormulaBar) { }
            public void Approve() { }
            public void CloseLiw() { }
            public void EditDocDefn(int fileIndex) { }
            public void UpdateList() { }
            public void HelpClick(int winHwnd) { }
            public void SaveFormState(int top, int left, int height, int width) { }
            public void SelectAll() { }
            public void AutoFit() { }
            public void MaxMinWidth() { }
            public void RestoreFormState() { }
        }
    }
}
