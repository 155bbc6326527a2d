using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary> View model for containing information about formulas</summary>
    public class FormulaInfoViewModel : ViewModelBase
    {
        /// <summary> True if the formula is backed by screening</summary>
        public bool IsScreening { get; private set; }

        /// <summary>Short description of the formula, if any.</summary>
        public string ShortDescription { get; private set; }

        /// <summary>True if the short description should be shown in the UI.</summary>
        public bool ShouldShowShortDescription { get; set; }

        /// <summary>
        /// Gets the flag to determine whether the text definition should be used to display
        /// definitions instead of an HTML renderer.
        /// </summary>
        public bool IsTextDefinitionShown { get; private set; }

        /// <summary> Definition for the formula</summary>
        public ViewModelBase Definitions { get; private set; }

        /// <summary> Segments of the formula with formulaic meaning</summary>
        public ObservableCollection<FormulaBreakdownViewModel> Parts { get; private set; }

        /// <summary> Description of the formula for tooltip</summary>
        public string FormulaTooltip { get; private set; }

        /// <summary>Construction initializing for a formula info view model.</summary>
        /// <param name="info">Information about the formula</param>
        public FormulaInfoViewModel(List<FormulaInfo> info)
        {
            // Checked before the null test, so the HTML view model exists even when info is null.
            IsTextDefinitionShown = !ServiceManager.CurrentServiceInfo.ShouldUseHtmlFormulaDefinitions;
            if (!IsTextDefinitionShown)
            {
                Definitions = new FormulaHtmlDefinitionViewModel(info);
            }

            // When info is null, Parts, ShortDescription and FormulaTooltip all stay null.
            if (info == null) return;

            List<FormulaInfo> newinfo = info.Where(o => o.HasInfo).ToList();

            // A short description is shown only when exactly one part has info; with zero or
            // several parts it is empty.
            ShortDescription = newinfo.Count == 1 ? newinfo[0].Description : string.Empty;

            if (IsTextDefinitionShown)
            {
                // Definitions
                var rootDefinitionViewModel = new FormulaDefinitionViewModel() { };
                Definitions = rootDefinitionViewModel;
                // Repeated names get one definition node each; the first entry wins.
                HashSet<string> namesListings = new HashSet<string>(); 
                foreach(FormulaInfo infoSegment in newinfo)
                {
                    if(!namesListings.Contains(infoSegment.Name))
                    {
                        new FormulaDefinitionViewModel(rootDefinitionViewModel, infoSegment);
                        namesListings.Add(infoSegment.Name);
                    }
                }                
            }

            // Tooltip
            StringBuilder sb = new StringBuilder();
            Parts = new ObservableCollection<FormulaBreakdownViewModel>();
            // Parts and the tooltip use every entry, including those without info. The names are
            // joined with no separator, for example "A" and "B" give "AB".
            foreach (FormulaInfo formulaPart in info)
            {
                Parts.Add(new FormulaBreakdownViewModel(formulaPart));
                sb.Append(formulaPart.Name);
            }
            FormulaTooltip = sb.ToString();
        }

        /// <summary>
        /// Disposes the definitions and every part before the base cleanup.
        /// </summary>
        protected override void OnDispose()
        {
            // Clean up all of the resources owned by this object
            if (Definitions != null) Definitions.Dispose();
            if(Parts != null)
            {
                foreach(FormulaBreakdownViewModel part in Parts)
                {
                    part.Dispose();
                }
            }
            base.OnDispose();
        }
    }
}
