/*
 * Holds the formula being saved together with the choice lists shown by the save dialog. The
 * constructor starts every list empty, and SetInfo later swaps in the lists from the service and
 * fills blank formula fields with defaults. Each list setter and ShowQuickReportOptions raise
 * PropertyChanged so bound controls refresh.
 */
using System.Collections.Generic;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    public class SaveFormulaViewModel : ViewModelBase
    {
        private bool _showQuickReportOptions;
        private CustomFormulaViewModel _customFormula;
        private List<string> _libraries;
        private List<string> _categories;
        private List<string> _excelFormats;
        private List<string> _relativeTypes;

        /// <summary>
        /// Lists start empty rather than null so bindings have something to show before SetInfo
        /// runs.
        /// </summary>
        public SaveFormulaViewModel(CustomFormulaViewModel c, bool showQuickReportSaveOptions)
        {
            CustomFormula = c;
            Libraries = new List<string>();
            Categories = new List<string>();
            RelativeTypes = new List<string>();
            ExcelFormats = new List<string>();
            ShowQuickReportOptions = showQuickReportSaveOptions;
        }

        /// <summary>
        /// Lists are replaced as given, even when null; defaults fill only blank fields, so an
        /// empty Library with libraries A and B becomes A, while an existing Library stays.
        /// </summary>
        public void SetInfo(List<string> libraries, List<string> categories, string defaultAuthor, List<string> relativeTypes, List<string> excelFormats)
        {
            Libraries = libraries;
            Categories = categories;
            RelativeTypes = relativeTypes;
            ExcelFormats = excelFormats;
            // Analyst uses IsNullOrEmpty, so a whitespace-only analyst is kept, unlike the
            // whitespace checks below.
            if (string.IsNullOrEmpty(CustomFormula.Analyst) && !string.IsNullOrEmpty(defaultAuthor))
            {
                CustomFormula.Analyst = defaultAuthor;
            }
            if (string.IsNullOrWhiteSpace(CustomFormula.Library) && Libraries != null && Libraries.Count > 0)
            {
                CustomFormula.Library = Libraries[0];
            }
            if (string.IsNullOrWhiteSpace(CustomFormula.Category) && Categories != null && Categories.Count > 0)
            {
                CustomFormula.Category = Categories[0];
            }
            // The relative type is defaulted only when quick report options are shown; Excel
            // formats never get a default.
            if (ShowQuickReportOptions && string.IsNullOrWhiteSpace(CustomFormula.RelativeType) &&
                RelativeTypes != null && RelativeTypes.Count > 0)
            {
                CustomFormula.RelativeType = RelativeTypes[0];
            }
        }

        public bool ShowQuickReportOptions
        {
            get { return _showQuickReportOptions; }
            set
            {
                _showQuickReportOptions = value;
                OnPropertyChanged("ShowQuickReportOptions");
            }
        }

        /// <summary>
        /// Raises no change notification, so replacing the formula after binding does not refresh
        /// bound controls.
        /// </summary>
        public CustomFormulaViewModel CustomFormula
        {
            get { return _customFormula; }
            set { _customFormula = value; }
        }

        public List<string> Libraries
        {
            get { return _libraries; }
            set
            {
                _libraries = value;
                OnPropertyChanged("Libraries");
            }
        }

        public List<string> Categories
        {
            get { return _categories; }
            set
            {
                _categories = value;
                OnPropertyChanged("Categories");
            }
        }

        public List<string> ExcelFormats
        {
            get { return _excelFormats; }
            set
            {
                _excelFormats = value;
                OnPropertyChanged("ExcelFormats");
            }
        }

        public List<string> RelativeTypes
        {
            get { return _relativeTypes; }
            set
            {
                _relativeTypes = value;
                OnPropertyChanged("RelativeTypes");
            }
        }
    }
}
