using BelreVo.TaskPane.FuelService.Models;
using BelreVo.Utilities.Atlas;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary>
    /// FormulaHtmlDefinitionViewModel represents a Collection od formula names.
    /// </summary>
    class FormulaHtmlDefinitionViewModel : ViewModelBase
    {

        /// <summary>
        /// ObservableCollection of string to store Formula Names.
        ///  ObservableCollection raises CollectionChanged event when an item is added, removed, or when the whole list is refreshed..
        /// </summary>
        private ObservableCollection<string> _formulaNames;

        /// <summary> Constructor </summary>
        /// <param name="formulaInfos"></param>
        public FormulaHtmlDefinitionViewModel(List<FormulaInfo> formulaInfos)
        {
            // Only entries with HasInfo are kept, and a null list gives an empty collection rather
            // than null.
            ObservableCollection<string> formulaNames = new ObservableCollection<string>();

            if (formulaInfos != null)
            {
                foreach (FormulaInfo info in formulaInfos)
                {
                    if (info.HasInfo)
                    {
                        formulaNames.Add(info.Name);
                    }
                }
            }

            // Assigned through the property so the change is raised once the list is complete.
            FormulaNames = formulaNames;
        }

        /// <summary>
        /// Gets or Sets FormulaNames to FormulaNames 
        /// </summary>
        public ObservableCollection<string> FormulaNames
        {
            get
            {
                return _formulaNames;
            }
            set
            {
                _formulaNames = value;
                OnPropertyChanged("FormulaNames");

            }
        }
    }
}
