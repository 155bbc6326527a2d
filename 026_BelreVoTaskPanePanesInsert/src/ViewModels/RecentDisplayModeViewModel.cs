/*
 * Provides a display mode listing the recently used formulas, and a list of recently used formula
 * names kept in the general registry. Names are stored newest first and capped at 25.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class RecentDisplayModeViewModel : ListDisplayModeViewModel
    {
        /// <summary>
        /// The list is filled from the context's RecentFormulasList, in that list's order.
        /// </summary>
        public RecentDisplayModeViewModel(FormulaListViewModel context) : base(Resources.MostRecentlyUsed, context) { }

        protected override void PopulateList(ObservableCollection<FormulaDefinitionViewModel> list)
        {
            foreach (var vm in _context.RecentFormulasList)
                list.Add(vm);
        }
    }

    class RecentlyUsedFormulas
    {
        public List<FormulaDefinitionViewModel> Formulas { get; private set; }
        public bool Loaded { get; set; }
        /// <summary>
        /// Max caps both lists; RegistryKey names the registry value holding the comma-joined
        /// names.
        /// </summary>
        const int Max = 25; const string RegistryKey = "RecentFormulas";
        private readonly List<string> _formulaNamesList;

        public RecentlyUsedFormulas()
        {
            try
            {
                Formulas = new List<FormulaDefinitionViewModel>();
                _formulaNamesList = new List<string>();
                // Names are read back by splitting on commas; an empty or missing value leaves the
                // list empty.
                var initialiSer = Globals.GeneralRegistry.ReadString(RegistryKey);
                if (!string.IsNullOrEmpty(initialiSer))
                    _formulaNamesList.AddRange(initialiSer.Split(','));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
		
        /// <summary>
        /// View models are tracked only once Loaded is true, but the name is always recorded and
        /// the registry value is rewritten on each call.
        /// </summary>
        public void Add(FormulaDefinitionViewModel vm)
        {
            try
            {
                if(Loaded)
                    AddToList(Formulas, vm, Max);
                AddToList(_formulaNamesList, vm.Name, Max);
                Globals.GeneralRegistry.WriteString(RegistryKey, SerializeFormulasToString());
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// A new item goes to the front and the oldest one is dropped if the list is over size; an
        /// existing item moves to the front. For example, [a,b] with size 2 plus c gives [c,a,b],
        /// then [c,a].
        /// </summary>
        private static void AddToList<T>(List<T> list, T item, int size)
        {
            if (!list.Contains(item))
            {
                list.Insert(0, item);
                if (list.Count > size) // limit the size of the recently used list
                    list.RemoveAt(size);
            }
            else
            {
                // move the element to the front of the list
                list.Remove(item);
                list.Insert(0, item);
            }
        }

        public string SerializeFormulasToString()
        {
            return string.Join(",", _formulaNamesList.ToArray());
        }
    }
}
