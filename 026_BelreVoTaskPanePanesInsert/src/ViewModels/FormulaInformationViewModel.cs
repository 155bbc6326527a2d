/*
 * Backs the formula information panel, which shows either one formula's definition or a combined
 * list for several selected formulas, along with a header naming them. SetFormula clears the panel
 * and then fills it for one formula or for several. ClearFormula resets every flag and disposes
 * the previous FormulaInfo. The view model listens to FormulaFactory's static
 * FormulaDefinitionChanged event, posting each notification to MainThread before reloading the
 * matching formula. It also listens for ServiceManager's initialization to learn whether
 * definitions use HTML, and OnDispose removes both subscriptions.
 */
using System.Collections.Generic;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaInformationViewModel : ViewModelBase
    {
        #region private

        private FormulaDefinitionViewModel _formula;
        /// <summary>
        /// Holds the list shown in multi-formula mode, so FormulaDefinitionChanged can replace one
        /// entry and rebuild the view; null otherwise.
        /// </summary>
        private List<FormulaDefinitionViewModel> Formulas;
        private FormulaInfoViewModel _formulaInfo;
        private bool _isSingleFormula;
        private bool _isMultiFormula;
        private bool _hasFormula;
        private bool _isScreening;
        private bool _shouldUseHtmlFormulaDefinitions;
        private string _header = Resources.FormulaInformationHeader;

        #endregion

        public FormulaInformationViewModel()
        {
            // The factory event is static, so it keeps this instance reachable until OnDispose
            // unsubscribes.
            FormulaFactory.FormulaDefinitionChanged += OnFactoryFormulaDefinitionChanged;
            
            FuelService.ServiceManager.ServiceInfoInitialized += ServiceInfoInitialized;
        }

        private void OnFactoryFormulaDefinitionChanged(object o, FormulaFactory.FormulaDefinitionChangedEventArgs e)
        {
            // The factory raises the event on whatever thread refetched the formula; posting moves
            // the reload and the property changes onto MainThread.
            MainThread.Post(state => FormulaDefinitionChanged(o, e), null);
        }
        
        private void ServiceInfoInitialized(object sender, System.EventArgs e)
        {
            // Copies the flag from the service info that is available once the service has
            // initialized.
            ShouldUseHtmlFormulaDefinitions = FuelService.ServiceManager.CurrentServiceInfo.ShouldUseHtmlFormulaDefinitions;
        }

        #region public vars

        public string Header
        {
            get { return _header; }
            set
            {
                _header = value;
                OnPropertyChanged("Header");
            }
        }

        public FormulaDefinitionViewModel Formula
        {
            get { return _formula; }
            set
            {
                _formula = value;
                OnPropertyChanged("Formula");
            }
        }

        public FormulaInfoViewModel FormulaInfo
        {
            get { return _formulaInfo; }
            set
            {
                _formulaInfo = value;
                OnPropertyChanged("FormulaInfo");
            }
        }

        public bool IsSingleFormula
        {
            get { return _isSingleFormula; }
            set
            {
                _isSingleFormula = value;
                OnPropertyChanged("IsSingleFormula");
            }
        }

        public bool IsMultiFormula
        {
            get { return _isMultiFormula; }
            set
            {
                _isMultiFormula = value;
                OnPropertyChanged("IsMultiFormula");
            }
        }

        public bool HasFormula
        {
            get { return _hasFormula; }
            set
            {
                _hasFormula = value;
                OnPropertyChanged("HasFormula");
            }
        }

        public bool IsScreening
        {
            get { return _isScreening; }
            set
            {
                _isScreening = value;
                OnPropertyChanged("IsScreening");
            }
        }

        public bool ShouldUseHtmlFormulaDefinitions
        {
            get { return _shouldUseHtmlFormulaDefinitions; }
            set
            {
                _shouldUseHtmlFormulaDefinitions = value;
                OnPropertyChanged("ShouldUseHtmlFormulaDefinitions");
            }
        }

        #endregion

        #region private methods

        /// <summary>
        /// Expects a non-null formula; its Name is appended to the header as "&lt;header&gt; -
        /// NAME".
        /// </summary>
        private void SetSingleFormula(FormulaDefinitionViewModel formula)
        {
            Formula = formula;

            IsSingleFormula = true;
            HasFormula = true;
            Header = Resources.FormulaInformationHeader + " - " + formula.Name;
        }

        /// <summary>
        /// Copies each definition's name and descriptions into FormulaInfo entries for the combined
        /// view, then builds a header that lists every name.
        /// </summary>
        private void SetMultipleFormulas(List<FormulaDefinitionViewModel> formulas)
        {
            Formulas = formulas;

            var names = new List<string>();
            var formulaInfoList = new List<FormulaInfo>();

            foreach (var formula in formulas)
            {
                formulaInfoList.Add(new FormulaInfo()
                {
                    Name = formula.Name,
                    Description = formula.Description,
                    FullDescription = formula.FullDescription,
                    DescriptionSegments = formula.FormulaDescription.DescriptionSegments,
                    HasInfo = true,
                });
                names.Add(formula.Name);
            }
            FormulaInfo = new FormulaInfoViewModel(formulaInfoList);

            IsMultiFormula = true;
            HasFormula = true;

            string selectedStr = Resources.FormulaInformationHeader;

            // Names follow the base header, the first after " - " and the rest after ", ": names
            // A, B and C give "<header> - A, B, C".
            for (var i = 0; i < names.Count; i++)
            {
                if (i == 0)
                {
                    selectedStr += " - ";
                }
                else
                {
                    selectedStr += ", ";
                }

                selectedStr += names[i];
            }
            Header = selectedStr;
        }
        #endregion

        #region public methods

        public void SetFormula(FormulaInstanceSelection currentFormulas)
        {
            // Clearing first means that a selection which is neither single nor holds more than
            // one formula leaves the panel empty.
            ClearFormula();
            if (currentFormulas.IsSingleFormula)
            {
                var currentFormula = currentFormulas.GetSingleFormla();
                SetSingleFormula(currentFormula.Definition);
            }
            else if (currentFormulas.Count > 1)
            {
                var formulaList = new List<FormulaDefinitionViewModel>();
                foreach (var viewModel in currentFormulas)
                {
                    formulaList.Add(viewModel.Definition);
                }
                SetMultipleFormulas(formulaList);
            }
        }

        public void ClearFormula()
        {
            if (FormulaInfo != null)
            {
                // FormulaInfo is disposed before it is dropped; the single-formula Formula is only
                // released.
                FormulaInfo.Dispose();
            }
            Formula = null;
            Formulas = null;
            FormulaInfo = null;
            IsSingleFormula = false;
            IsMultiFormula = false;
            HasFormula = false;
            Header = Resources.FormulaInformationHeader;
        }

        protected override void OnDispose()
        {
            FormulaFactory.FormulaDefinitionChanged -= OnFactoryFormulaDefinitionChanged;
            FuelService.ServiceManager.ServiceInfoInitialized -= ServiceInfoInitialized;
            ClearFormula();
            base.OnDispose();
        }
        
        private void FormulaDefinitionChanged(object sender, FormulaFactory.FormulaDefinitionChangedEventArgs e)
        {
            // IsScreening follows the latest notification even when no shown formula matches it.
            IsScreening = e.IsScreening;
            // Names are compared exactly as given in the event.
            if (IsSingleFormula && Formula.Name == e.Name)
            {
                // The factory refetched just before raising the event, so this read normally comes
                // from the refreshed cache.
                Formula formula = FormulaFactory.GetFormula(e.Name, e.IsScreening, false);
                SetSingleFormula(new FormulaDefinitionViewModel(formula));
            }
            else if (IsMultiFormula)
            {
                bool changed = false;
                // Only the first entry with a matching name is replaced, and the combined view is
                // rebuilt only when such an entry was found.
                for (var i = 0; i < Formulas.Count; i++)
                {
                    if (Formulas[i].Name == e.Name)
                    {
                        Formulas[i] = new FormulaDefinitionViewModel(
                                              FormulaFactory.GetFormula(e.Name, e.IsScreening, false));
                        changed = true;
                        break;
                    }                    
                }
                if (changed)
                {
                    SetMultipleFormulas(Formulas);
                }
            }
        }
        #endregion
    }
}
