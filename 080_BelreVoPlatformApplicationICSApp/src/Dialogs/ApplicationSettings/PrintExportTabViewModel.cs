/*
 * Keeps an editable copy of the print and export preferences held in a shared controller state.
 * The constructor copies the state into bindable properties, and CancelEdit copies it again, which
 * drops any changes. EndEdit logs any change to the chart size or styleset mode, then writes every
 * value back to the state. Each of the size and styleset modes is shown as a group of flags, and
 * EndEdit turns each group back into one mode by priority. A command lets the user pick a styleset
 * file for the explicit styleset path.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Exporting;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Logging;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    public class PrintExportTabViewModel : ViewModelBase, ITabViewModel, IEditableObject
    {
        /// <summary>
        /// The shared state is read on construction and on CancelEdit, and written only in EndEdit.
        /// Between those calls, edits live only in this view model's fields.
        /// </summary>
        private readonly ControllerStateWrapper _state;

        public String Name { get { return ApplicationSettingsDialogStrings.PrintExportTabName; } }

        private Boolean _shouldEmbedFontsInPdf;
        public Boolean ShouldEmbedFontsInPdf
        {
            get { return this._shouldEmbedFontsInPdf; }
            set { this.SetProperty(ref this._shouldEmbedFontsInPdf, value); }
        }

        /// <summary>
        /// Three flags stand for one size mode. If more than one is true, EndEdit prefers current
        /// size, then explicit size. If none is true, it falls back to prompting for a size.
        /// </summary>
        private Boolean _shouldOleExportWithCurrentChartSize = false;
        public Boolean ShouldOleExportWithCurrentChartSize
        {
            get { return this._shouldOleExportWithCurrentChartSize; }
            set { this.SetProperty(ref this._shouldOleExportWithCurrentChartSize, value); }
        }

        private Boolean _shouldPromptForOleExportSize;
        public Boolean ShouldPromptForOleExportSize
        {
            get { return this._shouldPromptForOleExportSize; }
            set { this.SetProperty(ref this._shouldPromptForOleExportSize, value); }
        }

        private Boolean _shouldOleExportWithExplicitSize;
        public Boolean ShouldOleExportWithExplicitSize
        {
            get { return this._shouldOleExportWithExplicitSize; }
            set { this.SetProperty(ref this._shouldOleExportWithExplicitSize, value); }
        }

        private PhysicalSize _explicitOleExportSize;
        public PhysicalSize ExplicitOleExportSize
        {
            get { Contract.Ensures(Contract.Result<PhysicalSize>() != null); return _explicitOleExportSize; }
            set
            {
                Contract.Requires(value != null);
                this.SetProperty(ref this._explicitOleExportSize, value);
            }
        }


        /// <summary>
        /// Two flags stand for the styleset mode, but EndEdit reads only the explicit flag. So the
        /// current flag does not change the saved mode.
        /// </summary>
        private Boolean _shouldUpdateActiveChartWithCurrentStyleset;
        public Boolean ShouldUpdateActiveChartWithCurrentStyleset
        {
            get { return this._shouldUpdateActiveChartWithCurrentStyleset; }
            set { this.SetProperty(ref this._shouldUpdateActiveChartWithCurrentStyleset, value); }
        }

        private Boolean _shouldUpdateActiveChartWithExplicitStyleset;
        public Boolean ShouldUpdateActiveChartWithExplicitStyleset
        {
            get { return this._shouldUpdateActiveChartWithExplicitStyleset; }
            set { this.SetProperty(ref this._shouldUpdateActiveChartWithExplicitStyleset, value); }
        }
        
        private FilePathInfo _explicitActiveChartStyleset;
        public FilePathInfo ExplicitActiveChartStyleset
        {
            get { return this._explicitActiveChartStyleset; }
            set { this.SetProperty(ref this._explicitActiveChartStyleset, value); }
        }

        private readonly ICommand _chooseExplicitActiveChartStylesetCommand;
        public ICommand ChooseExplicitActiveChartStylesetCommand
        {
            get { Contract.Ensures(Contract.Result<ICommand>() != null); return _chooseExplicitActiveChartStylesetCommand; }
        }

        public PrintExportTabViewModel(IServiceProvider services, ControllerStateWrapper state)
            : base(services)
        {
            this._state = state;
            // The command is created once and exposed read-only. It runs
            // ChooseExplicitActiveChartStyleset each time it is executed.
            this._chooseExplicitActiveChartStylesetCommand = new StrongRelayCommand(this.ChooseExplicitActiveChartStyleset);
            this.InitializeFromState();
        }


        /// <summary>
        /// Every assignment goes through a property setter and so through SetProperty, which keeps
        /// bound controls in step. This method runs both on construction and when edits are
        /// cancelled.
        /// </summary>
        private void InitializeFromState()
        {
            this.ShouldEmbedFontsInPdf = this._state.EmbedFontForPdfExporting;

            // Each flag compares against the same stored mode. For example, mode
            // PromptOnExportForSize makes only ShouldPromptForOleExportSize true and the other two
            // false.
            this.ShouldOleExportWithCurrentChartSize = this._state.ActiveChartSize.Mode == ActiveChartSizeMode.CurrentChartSize;
            this.ShouldPromptForOleExportSize = this._state.ActiveChartSize.Mode == ActiveChartSizeMode.PromptOnExportForSize;
            this.ShouldOleExportWithExplicitSize = this._state.ActiveChartSize.Mode == ActiveChartSizeMode.ExplicitSize;
            
            // The explicit size is loaded whatever the mode is, so a stored size is already shown
            // if the user switches to explicit size.
            this.ExplicitOleExportSize = this._state.ActiveChartSize.ExplicitSize;

            this.ShouldUpdateActiveChartWithCurrentStyleset = this._state.ActiveChartStyleset.Mode == ActiveChartStylesetMode.Current;
            this.ShouldUpdateActiveChartWithExplicitStyleset = this._state.ActiveChartStyleset.Mode == ActiveChartStylesetMode.Explicit;
            this.ExplicitActiveChartStyleset = this._state.ActiveChartStyleset.ExplicitStylesetPath;
        }

        public void BeginEdit() { }

        public void CancelEdit()
        {
            // The state is untouched until EndEdit, so reading it again here reverts every unsaved
            // edit on this tab.
            this.InitializeFromState();
        }

        public void EndEdit()
        {
            // With both the current and explicit flags false, the result is PromptOnExportForSize,
            // even if the prompt flag is also false.
            var newChartSizeSetting = this.ShouldOleExportWithCurrentChartSize ? ActiveChartSizeMode.CurrentChartSize :
                this.ShouldOleExportWithExplicitSize ? ActiveChartSizeMode.ExplicitSize :
                                              ActiveChartSizeMode.PromptOnExportForSize;

            // Any case other than the explicit flag being true gives Current.
            var newStylesetSetting = this.ShouldUpdateActiveChartWithExplicitStyleset ? ActiveChartStylesetMode.Explicit :
                                              ActiveChartStylesetMode.Current;

            // Logging runs before the state is written, so the comparison sees the old modes. The
            // lambda yields null when neither mode changed, and otherwise an object holding both
            // new modes.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "PrintExportSettingsChanged",
                () => (
                   newChartSizeSetting != this._state?.ActiveChartSize.Mode ||
                   newStylesetSetting != this._state?.ActiveChartStyleset.Mode
                ) ? new { ChartSizePref = newChartSizeSetting, ChartStylesetPref = newStylesetSetting } : null
            );

            // The result of With is assigned back to the state. The explicit size is passed on
            // even when the mode is not ExplicitSize, so it is kept for later.
            this._state.ActiveChartSize = this._state.ActiveChartSize.With(mode: newChartSizeSetting,
                                                                           explicitSize: this.ExplicitOleExportSize);
            this._state.ActiveChartStyleset = this._state.ActiveChartStyleset.With(mode: newStylesetSetting,
                                                                                   explicitStylesetPath: this.ExplicitActiveChartStyleset);
            this._state.EmbedFontForPdfExporting = this.ShouldEmbedFontsInPdf;
        }


        private void ChooseExplicitActiveChartStyleset()
        {
            var chosenStyleset = this.Services.GetServiceOrThrow<IStylesetsServices>().ChooseStyleset();
            // An Empty result leaves the current path unchanged, so a stored path is not cleared.
            if (chosenStyleset != FilePathInfo.Empty)
                this.ExplicitActiveChartStyleset = chosenStyleset;
        }
    }
}
