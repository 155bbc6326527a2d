/*
 * Exercises three report-dialog view models without a window. It checks FormulaSelectionState
 * comparison when one side never set ls_formulaState, OptMinibase.Settings raising
 * basedOnIsEnabled when the based-on type changes, and MARPA_ViewModel writing statuses back to
 * its OptMultipleAreaPA.
 */
using System.Collections.Generic;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.UI;
using Xunit;

namespace QuickReportUI.Tests
{
    /// <summary>
    /// The logic under the report dialogs that runs without WPF: the formula bar's selection
    /// state, the mini-base settings, and the multiple-area dialog's statuses.
    /// </summary>
    public class DialogViewModelTests
    {
        [Fact]
        public void AFormulaSelectionStateIsUnequalToOneNeverInitializedInsteadOfThrowing()
        {
            var initialized = new FormulaSelectionState("cours") { ls_formulaState = new List<FormulaSelectionState.FormulaState>() };
            var never = new FormulaSelectionState("cours");

            // Compared in both directions, since either side may be the one missing the list. Both
            // calls must return false without throwing.
            Assert.False(initialized.IsEqual(never));
            Assert.False(never.IsEqual(initialized));
        }

        [Fact]
        public void SwitchingTheBasedOnTypeTellsTheViewThatBasedOnIsEnabledChanged()
        {
            var settings = new OptMinibase.Settings();
            var raised = new List<string>();
            settings.PropertyChanged += (o, e) => raised.Add(e.PropertyName);

            settings.basedOn.type = MERBasedOnType.eNone;

            Assert.Contains("basedOnIsEnabled", raised);
        }

        [Fact]
        public void AReportLoadedForEditThenDeletedByTheUserIsSavedAsDeleted()
        {
            var opt = new OptMultipleAreaPA();
            opt.LsXReportPA.Add(new OptXReportPA { key = "A", range = "Sheet1!A1:B2", status = eXReportStatus.eToEdit });
            opt.LsXReportPA.Add(new OptXReportPA { key = "B", range = "Sheet1!D1:E2", status = eXReportStatus.eVisible });
            var marpa = new MARPA_ViewModel(opt, null);
            marpa.Load(opt);

            marpa.LsXReportPA[0].Delete();
            // Save is reached by reflection. Afterwards, the report loaded as eToEdit and then
            // deleted must be stored as eDeleted, while the untouched one keeps eVisible.
            typeof(MARPA_ViewModel).GetMethod("Save").Invoke(marpa, new object[] { opt });

            Assert.Equal(eXReportStatus.eDeleted, opt.LsXReportPA[0].status);
            Assert.Equal(eXReportStatus.eVisible, opt.LsXReportPA[1].status);
        }
    }
}
