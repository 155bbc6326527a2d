using System;
using System.Windows.Controls;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    public class CompanyGuideViewModel : ViewModelBase
    {
        #region Constructor

        /// <summary>
        /// If CompanyGuide is enabled it will be expanded by default.
        /// </summary>
        public CompanyGuideViewModel()
        {
            // Starts expanded, so the report section is open until a collapse is saved.
            IsCompanyReportExpanded = true;
        }

        /// <summary>
        /// Determines if a reports is valid for the current company using CompanyReports.
        /// </summary>
        /// <param name="formula">Current formula from detail pane.</param>
        /// <param name="symbol">Current symbol from detail pane.</param>
        /// <returns></returns>
        public bool Refresh(string formula, string symbol)
        {
            try
            {
                // Cleared first so that, if the service call throws, the flag stays false and the
                // panel hides the report section.
                HasCompanyGuideReport = false;
                // With no formula only the symbol is checked, otherwise the formula and symbol are
                // checked together.
                return HasCompanyGuideReport = 
                    String.IsNullOrEmpty(formula) ? 
                        ServiceManager.IsValidIdentifier(symbol) : 
                        ServiceManager.IsValidIdentifierFormula(formula, symbol);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            // Any failure is logged and reported as having no report.
            return false;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Collapses the expanders to save space in the Detail panel and
        /// saves thier state to be able to re-expand.
        /// </summary>
        public void SaveAndCollapseExpandersState()
        {
            // The current state is stored before collapsing, so calling this twice in a row saves
            // the collapsed state and a later restore will not re-expand.
            _saveExpanderState = IsCompanyReportExpanded;
            IsCompanyReportExpanded = false;
            // This flag is never cleared, so after the first collapse every later restore applies
            // the saved state.
            _shouldReExpandState = true;
        }

        /// <summary>
        /// Restore expander state from the saved expander state.
        /// </summary>
        public void RestoreExpandersState()
        {
            // A restore before any collapse leaves the current state untouched.
            if (!_shouldReExpandState) return;

            IsCompanyReportExpanded = _saveExpanderState;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Determines if the CompanyReports expander should be expanded.
        /// For it to expand there must be a Company Guide current company.
        /// </summary>
        public bool IsCompanyReportExpanded
        {
            get { return _isCompanyReportExpanded; }
            set
            {
                _isCompanyReportExpanded = value;
                OnPropertyChanged("IsCompanyReportExpanded");
            }
        }

        /// <summary>
        /// Determines if the Detail Pane should display the Company Guide expanders.
        /// </summary>
        public bool HasCompanyGuideReport
        {
            get { return _hasCompanyGuideReport; }
            set
            {
                _hasCompanyGuideReport = value;
                OnPropertyChanged("HasCompanyGuideReport");
            }
        }

        /// <summary>
        /// The identifier for the Company on which the Reports or Information data is about.
        /// </summary>
        public string CompanyIdentifier
        {
            get { return _companyIdentifier; }
            set
            {
                _companyIdentifier = value;
                OnPropertyChanged("CompanyIdentifier");
            }
        }

        #endregion

        #region Member Variables

        /// <summary>
        /// INST5340050 - Check if the the expaanders has been already set to collapse
        /// </summary>
        private bool _shouldReExpandState;

        /// <summary>
        /// INST5340050 - Saved the expander state if the current state is collapsed.
        /// This is used to re-expand the previous expanded expander the next time the detail pane renders.
        /// </summary>
        private bool _saveExpanderState;

        /// <summary>
        /// Backing field for IsCompanyReportExpanded property.
        /// </summary>
        private bool _isCompanyReportExpanded;

        /// <summary>
        /// Backing field for HasCompanyGuideReport property.
        /// </summary>
        private bool _hasCompanyGuideReport;

        /// <summary>
        /// The backing field for CompanyIdentifier property.
        /// </summary>
        private string _companyIdentifier;

        #endregion
    }
}
